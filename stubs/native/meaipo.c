/* Stand-in for MEAIPO.DLL, the mail server's post office library (CylaTia/src/Postoffice.vb):
   PostofficeGet over $WEBMAIL_DATA/records/postoffices.txt.

   One post office a line, fields in IPOSTOFFICETYPE order separated by a tab (\t, \n and \\
   escape a tab, a line break and a backslash inside a value), integers in decimal:
     Account <TAB> Name <TAB> Status
   Name is the key (record_find in common.h); Status 1 is enabled. Example:
     po	po	1 */
#include "common.h"

typedef struct {
    char Account[256], Name[256];
    int Status;
} IPOSTOFFICETYPE;

static const field_t fields[] = {
    REC_TEXT(IPOSTOFFICETYPE, Account), REC_TEXT(IPOSTOFFICETYPE, Name), REC_INT(IPOSTOFFICETYPE, Status) };
static const record_kind_t postoffices = { "records/postoffices.txt", fields, 3, { 1 }, 1 };
static __thread int last_found = -1;

/* 1 found (the record filled in), 0 not found or no record file. */
API int PostofficeGet(IPOSTOFFICETYPE *lpPostoffice)
{
    return record_find(&postoffices, &last_found, (char *)lpPostoffice, 0);
}
