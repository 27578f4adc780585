/* Stand-in for MEAIPO.DLL, the mail server's post office library (001_CylaTia/src/Postoffice.vb):
   PostofficeGet over $WEBMAIL_DATA/records/postoffices.txt.

   One post office a line, fields in IPOSTOFFICETYPE order separated by a tab (\t, \n and \\
   escape a tab, a line break and a backslash inside a value), integers in decimal:
     Account <TAB> Name <TAB> Status
   Name is the key and compares case-insensitively; Status 1 is enabled. Example:
     po	po	1 */
#include <limits.h>
#include <stdlib.h>
#include <strings.h>
#include "common.h"

typedef struct {
    char Account[256], Name[256];
    int Status;
} IPOSTOFFICETYPE;

/* 1 found (the record filled in), 0 not found or no record file. */
API int PostofficeGet(IPOSTOFFICETYPE *lpPostoffice)
{
    char path[PATH_MAX], *f[3];
    lines_t l;
    int i, rc = 0;

    LOCK();
    data_file(path, "records/postoffices.txt");
    load_lines(path, &l);
    for (i = 0; i < l.n && !rc; i++) {
        split_record(l.line[i], f, 3);
        if (strcasecmp(f[1], lpPostoffice->Name) == 0) {
            set_field(lpPostoffice->Account, sizeof lpPostoffice->Account, f[0]);
            set_field(lpPostoffice->Name, sizeof lpPostoffice->Name, f[1]);
            lpPostoffice->Status = atoi(f[2]);
            rc = 1;
        }
        free(f[0]);
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}
