/* Stand-in for MEAISV.DLL, the mail server's server list library (001_CylaTia/src/Server.vb):
   ServerGet, ServerFindFirst/Next, ServerAdd, ServerEdit, ServerRemove and SetCurrentHost over
   $WEBMAIL_DATA/records/servers.txt.

   One server a line, fields in ISERVERTYPE order separated by a tab (\t, \n and \\ escape a tab,
   a line break and a backslash inside a value), integers in decimal:
     Address <TAB> Port <TAB> DisplayName <TAB> Status
   Example:
     mail.example.com	25	Mail server	1
   Get, the finds, Edit and Remove take the first records whose fields equal every field the
   caller filled in (strings case-insensitively; "" and 0 match anything); 1 means success. */
#include "common.h"

typedef struct {
    char Address[64];
    int Port;
    char DisplayName[64];
    int Status;
} ISERVERTYPE;

static const rec_field_t fields[] = {
    REC_STR(ISERVERTYPE, Address), REC_INT(ISERVERTYPE, Port),
    REC_STR(ISERVERTYPE, DisplayName), REC_INT(ISERVERTYPE, Status)
};
static const rec_type_t servers = { "servers.txt", fields, 4 };
REC_LIBRARY(Server, ISERVERTYPE, servers)
