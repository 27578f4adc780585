/* Stand-in for MEAIPS.DLL, the mail server's library of POP3 access rules
   (001_CylaTia/src/POPAccess.vb): POPAccessGet, POPAccessFindFirst/Next, POPAccessAdd,
   POPAccessEdit, POPAccessRemove and SetCurrentHost over $WEBMAIL_DATA/records/popaccess.txt.

   One rule a line, fields in IPOPACCESSTYPE order separated by a tab (\t, \n and \\ escape a
   tab, a line break and a backslash inside a value), integers in decimal:
     Mode <TAB> AddressMask <TAB> Status <TAB> Account <TAB> Right
   Example:
     1	192.168.*	1	example.com	allow
   Get, the finds, Edit and Remove take the first records whose fields equal every field the
   caller filled in (strings case-insensitively; "" and 0 match anything); 1 means success. */
#include "common.h"

typedef struct {
    int Mode;
    char AddressMask[512];
    int Status;
    char Account[128], Right[64];
} IPOPACCESSTYPE;

static const rec_field_t fields[] = {
    REC_INT(IPOPACCESSTYPE, Mode), REC_STR(IPOPACCESSTYPE, AddressMask), REC_INT(IPOPACCESSTYPE, Status),
    REC_STR(IPOPACCESSTYPE, Account), REC_STR(IPOPACCESSTYPE, Right)
};
static const rec_type_t rules = { "popaccess.txt", fields, 5 };
REC_LIBRARY(POPAccess, IPOPACCESSTYPE, rules)
