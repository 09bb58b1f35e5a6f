# make test: builds the program and the stand-ins of stubs/, then runs the tests (under a display).
# make run ARGS="COMMANDFILE [-s|-d]": starts the program with the stand-ins; NO_OUTLOOK=1 leaves
# the Outlook stand-in out of the program's folder.
OUT = src/bin/Debug/net48
STUBS = stubs/bin

all:
	mkdir -p $(STUBS)
	gcc -shared -fPIC -o $(STUBS)/libkernel32.so stubs/kernel32/kernel32.c
	gcc -shared -fPIC -o $(STUBS)/libmapi32.so stubs/mapi32/mapi32.c
	dotnet build stubs/Outlook -o $(STUBS)
	dotnet build stubs/thunderbird -o $(STUBS)
	dotnet build src

test: all
	MONO_IOMAP=all dotnet test tests

run: all
	$(if $(NO_OUTLOOK),rm -f,cp $(STUBS)/Outlook.dll) $(OUT)/Outlook.dll
	MONO_IOMAP=all LD_PRELOAD=$(CURDIR)/$(STUBS)/libkernel32.so LD_LIBRARY_PATH=$(CURDIR)/$(STUBS) \
		$(if $(DISPLAY),,xvfb-run -a) mono $(OUT)/Sendmail.exe $(ARGS)

.PHONY: all test run
