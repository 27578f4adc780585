/* Stand-in for MEAISV.DLL, the mail server's server list library (CylaTia/src/Server.vb):
   ServerGet, ServerFindFirst/Next, ServerAdd, ServerEdit and ServerRemove over
   $WEBMAIL_DATA/records/servers.txt.

   One server a line, fields in ISERVERTYPE order separated by a tab (\t, \n and \\ escape a tab,
   a line break and a backslash inside a value), integers in decimal:
     Address <TAB> Port <TAB> DisplayName <TAB> Status
   Example:
     mail.example.com	25	Mail server	1
   Every field is a key (see record_find and record_change in common.h: "" and 0 match anything);
   1 means success. */
#include "common.h"

typedef struct {
    char Address[64];
    int Port;
    char DisplayName[64];
    int Status;
} ISERVERTYPE;

static const field_t fields[] = {
    REC_TEXT(ISERVERTYPE, Address), REC_INT(ISERVERTYPE, Port),
    REC_TEXT(ISERVERTYPE, DisplayName), REC_INT(ISERVERTYPE, Status)
};
static const record_kind_t servers = { "records/servers.txt", fields, 4, { 0, 1, 2, 3 }, 4 };
RECORD_LIBRARY(Server, ISERVERTYPE, servers)
