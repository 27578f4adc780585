/* Stand-in for MEAISM.DLL, the mail server's library of SMTP access rules
   (001_CylaTia/src/SMTPAccess.vb): SMTPAccessGet, SMTPAccessFindFirst/Next, SMTPAccessAdd,
   SMTPAccessEdit, SMTPAccessRemove and SetCurrentHost over $WEBMAIL_DATA/records/smtpaccess.txt,
   whose lines and searches are those of the POP3 access rules (meaips.c). */
#include "common.h"

typedef struct {
    int Mode;
    char AddressMask[512];
    int Status;
    char Account[128], Right[64];
} ISMTPACCESSTYPE;

static const rec_field_t fields[] = {
    REC_INT(ISMTPACCESSTYPE, Mode), REC_STR(ISMTPACCESSTYPE, AddressMask), REC_INT(ISMTPACCESSTYPE, Status),
    REC_STR(ISMTPACCESSTYPE, Account), REC_STR(ISMTPACCESSTYPE, Right)
};
static const rec_type_t rules = { "smtpaccess.txt", fields, 5 };
REC_LIBRARY(SMTPAccess, ISMTPACCESSTYPE, rules)
