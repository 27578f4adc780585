/* Stand-in for MEAIAM.DLL, the mail server's address map library (CylaTia/src/AddressMap.vb):
   AddressMapFindFirst and AddressMapFindNext over $WEBMAIL_DATA/records/addressmaps.txt.

   One address map a line, fields in IADDRESSMAPTYPE order separated by a tab (\t, \n and \\
   escape a tab, a line break and a backslash inside a value):
     Account <TAB> SourceAddress <TAB> DestinationAddress <TAB> Scope
   Mail for SourceAddress is delivered to DestinationAddress. Example:
     po	[SMTP:user@example.com]	[SF:po/user]	
   A search matches the records whose fields equal (case-insensitively) every field the caller
   filled in; empty fields match anything. FindNext goes on after the last record found by this
   thread's previous FindFirst or FindNext. */
#include "common.h"

typedef struct {
    char Account[256], SourceAddress[512], DestinationAddress[512], Scope[256];
} IADDRESSMAPTYPE;

static const field_t fields[] = {
    REC_TEXT(IADDRESSMAPTYPE, Account), REC_TEXT(IADDRESSMAPTYPE, SourceAddress),
    REC_TEXT(IADDRESSMAPTYPE, DestinationAddress), REC_TEXT(IADDRESSMAPTYPE, Scope) };
static const record_kind_t address_maps = { "records/addressmaps.txt", fields, 4, { 0, 1, 2, 3 }, 4 };
static __thread int last_found = -1;

API int AddressMapFindFirst(IADDRESSMAPTYPE *lpAddressMap)
{
    return record_find(&address_maps, &last_found, (char *)lpAddressMap, 0);
}

/* 1 found, 0 no more. */
API int AddressMapFindNext(IADDRESSMAPTYPE *lpAddressMap)
{
    return record_find(&address_maps, &last_found, (char *)lpAddressMap, 1);
}
