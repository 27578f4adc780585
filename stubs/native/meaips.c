/* Stand-in for MEAIPS.DLL, the mail server's library of POP3 access rules
   (CylaTia/src/POPAccess.vb): POPAccessGet, POPAccessFindFirst/Next, POPAccessAdd,
   POPAccessEdit and POPAccessRemove over $WEBMAIL_DATA/records/popaccess.txt.

   One rule a line, fields in IPOPACCESSTYPE order (access_rule_t in common.h) separated by a tab
   (\t, \n and \\ escape a tab, a line break and a backslash inside a value), integers in decimal:
     Mode <TAB> AddressMask <TAB> Status <TAB> Account <TAB> Right
   Example:
     1	192.168.*	1	example.com	allow
   Every field is a key (see record_find and record_change in common.h: "" and 0 match anything);
   1 means success. */
#include "common.h"

static const record_kind_t rules = { "records/popaccess.txt", access_rule_fields, 5, { 0, 1, 2, 3, 4 }, 5 };
RECORD_LIBRARY(POPAccess, access_rule_t, rules)
