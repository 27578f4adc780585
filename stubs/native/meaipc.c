/* Stand-in for MEAIPC.DLL, the mail server's POP retrieval library (CylaTia/src/POPRetriever.vb):
   POPRetreiverGet, FindFirst, FindNext, Add, Edit and Remove over
   $WEBMAIL_DATA/records/popretrievers.txt.

   One remote POP3 account a line, fields in IPOPRETREIVERTYPE order separated by a tab (\t, \n and
   \\ escape a tab, a line break and a backslash inside a value), integers in decimal:
     Status <TAB> LocalPostoffice <TAB> LocalMailbox <TAB> MailServer <TAB> Port <TAB> APOP <TAB>
     LeaveOnServer <TAB> UserName <TAB> Password <TAB> DownloadNewOnly <TAB> CheckEvery <TAB>
     LastUsed <TAB> DownloadedMessagesFile
   The key is LocalPostoffice, LocalMailbox, MailServer, Port and UserName (see record_find and
   record_change in common.h; a Port of -1 matches any; Add refuses a second record with the same
   key). Example:
     1	po	user	pop.example.net	110	0	1	remote	secret	1	0	0	 */
#include "common.h"

typedef struct {
    int Status;
    char LocalPostoffice[128], LocalMailbox[64], MailServer[512];
    int Port, APOP, LeaveOnServer;
    char UserName[128], Password[64];
    int DownloadNewOnly, CheckEvery, LastUsed;
    char DownloadedMessagesFile[64];
} IPOPRETREIVERTYPE;

static const field_t fields[] = {
    REC_INT(IPOPRETREIVERTYPE, Status), REC_TEXT(IPOPRETREIVERTYPE, LocalPostoffice), REC_TEXT(IPOPRETREIVERTYPE, LocalMailbox),
    REC_TEXT(IPOPRETREIVERTYPE, MailServer), REC_INT(IPOPRETREIVERTYPE, Port), REC_INT(IPOPRETREIVERTYPE, APOP),
    REC_INT(IPOPRETREIVERTYPE, LeaveOnServer), REC_TEXT(IPOPRETREIVERTYPE, UserName), REC_TEXT(IPOPRETREIVERTYPE, Password),
    REC_INT(IPOPRETREIVERTYPE, DownloadNewOnly), REC_INT(IPOPRETREIVERTYPE, CheckEvery), REC_INT(IPOPRETREIVERTYPE, LastUsed),
    REC_TEXT(IPOPRETREIVERTYPE, DownloadedMessagesFile) };
static const record_kind_t accounts = { "records/popretrievers.txt", fields, 13, { 1, 2, 3, 4, 7 }, 5 };

RECORD_LIBRARY(POPRetreiver, IPOPRETREIVERTYPE, accounts)
