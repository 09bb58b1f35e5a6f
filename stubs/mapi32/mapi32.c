/* Stand-in for mapi32.dll, the Simple MAPI of the default mail client, a Windows DLL: MAPISendMail
 * only, which prints the message it got and returns 0 (SUCCESS_SUCCESS). Built as libmapi32.so.
 * ULONG is 32 bits, pointers 64, as in the Visual Basic structures of Express. */
#include <stdint.h>
#include <stdio.h>

typedef struct {
    uint32_t ulReserved, ulRecipClass;
    char *lpszName, *lpszAddress;
    uint32_t ulEIDSize;
    void *lpEntryID;
} MapiRecipDesc;

typedef struct {
    uint32_t ulReserved, flFlags, nPosition;
    char *lpszPathName, *lpszFileName;
    void *lpFileType;
} MapiFileDesc;

typedef struct {
    uint32_t ulReserved;
    char *lpszSubject, *lpszNoteText, *lpszMessageType, *lpszDateReceived, *lpszConversationID;
    uint32_t flFlags;
    MapiRecipDesc *lpOriginator;
    uint32_t nRecipCount;
    MapiRecipDesc *lpRecips;
    uint32_t nFileCount;
    MapiFileDesc *lpFiles;
} MapiMessage;

#define MAPI_TO 1
#define MAPI_DIALOG 8

uint32_t MAPISendMail(uintptr_t session, uintptr_t uiParam, MapiMessage *message, uint32_t flags,
                      uint32_t reserved)
{
    uint32_t i;
    for (i = 0; i < message->nRecipCount; i++)
        printf("MAPI %s: %s <%s>\n", message->lpRecips[i].ulRecipClass == MAPI_TO ? "MAPI_TO" : "MAPI_CC",
               message->lpRecips[i].lpszName, message->lpRecips[i].lpszAddress);
    printf("MAPI subject: %s\n", message->lpszSubject ? message->lpszSubject : "");
    printf("MAPI body: %s\n", message->lpszNoteText ? message->lpszNoteText : "");
    for (i = 0; i < message->nFileCount; i++)
        printf("MAPI attachment: %s\n", message->lpFiles[i].lpszPathName);
    printf("MAPI flags: %u%s\n", flags, flags & MAPI_DIALOG ? " MAPI_DIALOG" : "");
    fflush(stdout);
    return 0;
}
