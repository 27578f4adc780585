/* Stand-in for MEAISM.DLL, the mail server's library of SMTP access rules
   (CylaTia/src/SMTPAccess.vb): SMTPAccessGet, SMTPAccessFindFirst/Next, SMTPAccessAdd,
   SMTPAccessEdit and SMTPAccessRemove over $WEBMAIL_DATA/records/smtpaccess.txt, whose lines and
   searches are those of the POP3 access rules (meaips.c). */
#include "common.h"

static const record_kind_t rules = { "records/smtpaccess.txt", access_rule_fields, 5, { 0, 1, 2, 3, 4 }, 5 };
RECORD_LIBRARY(SMTPAccess, access_rule_t, rules)
