/* Stand-in for kernel32.dll, a Windows DLL: GetPrivateProfileString only, reading the INI file
 * for real. Loaded with LD_PRELOAD, since Mono maps kernel32.dll to the runtime itself. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

/* Section and key are matched without regard to case; the default is taken when either is
 * absent. At most size-1 characters and a closing NUL are written; the count is returned. */
unsigned int GetPrivateProfileString(const char *section, const char *key, const char *deflt,
                                     char *buffer, unsigned int size, const char *fileName)
{
    char path[4096], line[4096], value[4096], *p;
    const char *result = deflt ? deflt : "";
    int inSection = 0;
    FILE *file;

    snprintf(path, sizeof path, "%s", fileName);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    file = fopen(path, "r");
    while (file && fgets(line, sizeof line, file)) {
        char *text = trim(line);
        if (*text == '[' && (p = strchr(text, ']'))) {
            *p = '\0';
            inSection = strcasecmp(trim(text + 1), section) == 0;
        } else if (inSection && (p = strchr(text, '='))) {
            *p = '\0';
            if (strcasecmp(trim(text), key) == 0) {
                snprintf(value, sizeof value, "%s", trim(p + 1));
                result = value;
                break;
            }
        }
    }
    if (file) fclose(file);
    if (size == 0) return 0;
    snprintf(buffer, size, "%s", result);
    return (unsigned int)strlen(buffer);
}
