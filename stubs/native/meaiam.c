/* Stand-in for MEAIAM.DLL, the mail server's address map library (001_CylaTia/src/AddressMap.vb):
   AddressMapFindFirst and AddressMapFindNext over $WEBMAIL_DATA/records/addressmaps.txt.

   One address map a line, fields in IADDRESSMAPTYPE order separated by a tab (\t, \n and \\
   escape a tab, a line break and a backslash inside a value):
     Account <TAB> SourceAddress <TAB> DestinationAddress <TAB> Scope
   Mail for SourceAddress is delivered to DestinationAddress. Example:
     po	[SMTP:user@example.com]	[SF:po/user]	
   A search matches the records whose fields equal (case-insensitively) every field the caller
   filled in; empty fields match anything. FindNext goes on after the last record found by this
   thread's previous FindFirst or FindNext. */
#include <limits.h>
#include <stdlib.h>
#include <strings.h>
#include "common.h"

typedef struct {
    char Account[256], SourceAddress[512], DestinationAddress[512], Scope[256];
} IADDRESSMAPTYPE;

static __thread int last_found = -1;

static int field_matches(const char *want, const char *have)
{
    return !*want || strcasecmp(want, have) == 0;
}

/* Finds the first matching record at index from or after; 1 found (the record filled in). */
static int find_from(IADDRESSMAPTYPE *m, int from)
{
    char path[PATH_MAX], *f[4];
    lines_t l;
    int i, rc = 0;

    LOCK();
    data_file(path, "records/addressmaps.txt");
    load_lines(path, &l);
    for (i = from; i < l.n && !rc; i++) {
        split_record(l.line[i], f, 4);
        if (field_matches(m->Account, f[0]) && field_matches(m->SourceAddress, f[1]) &&
            field_matches(m->DestinationAddress, f[2]) && field_matches(m->Scope, f[3])) {
            set_field(m->Account, sizeof m->Account, f[0]);
            set_field(m->SourceAddress, sizeof m->SourceAddress, f[1]);
            set_field(m->DestinationAddress, sizeof m->DestinationAddress, f[2]);
            set_field(m->Scope, sizeof m->Scope, f[3]);
            last_found = i;
            rc = 1;
        }
        free(f[0]);
    }
    if (!rc) last_found = l.n; /* the search is over: FindNext finds nothing more */
    free_lines(&l);
    UNLOCK();
    return rc;
}

API int AddressMapFindFirst(IADDRESSMAPTYPE *lpAddressMap)
{
    last_found = -1;
    return find_from(lpAddressMap, 0);
}

/* 1 found, 0 no more. */
API int AddressMapFindNext(IADDRESSMAPTYPE *lpAddressMap)
{
    return find_from(lpAddressMap, last_found + 1);
}
