/* Stand-in for MEAISO.DLL, the mail server's system option library (CylaTia/src/SystemOption.vb,
   CylaTiaEx.vb Licensing): GetOption, SetOption, SetCurrentHost and LicenseGranted.

   Options are records in $WEBMAIL_DATA/records/options.txt, one a line, fields separated by a tab
   (\t, \n and \\ escape a tab, a line break and a backslash inside a value):
     Scope <TAB> Query <TAB> ValueName <TAB> Value
   Scope 1 is a post office (Query = the post office), 2 a mailbox (Query = "postoffice/mailbox").
   Query and ValueName compare case-insensitively. Example:
     2	po/user	WebMail-Charset	utf-8 */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

#define VALUE_SIZE 2048 /* the caller's buffer: Space(2048) */

/* 1 and the value in ReturnValue when the option is set; 0 leaves the buffer as it is. */
API int GetOption(int Scope, char *Query, char *ValueName, char *ReturnValue)
{
    int found;

    LOCK();
    found = option_get(Scope, Query ? Query : "", ValueName ? ValueName : "", ReturnValue, VALUE_SIZE);
    UNLOCK();
    vb_string_done(Query);
    vb_string_done(ValueName);
    return found;
}

/* Sets (adds or replaces) the option; 1 on success. */
API int SetOption(int Scope, char *Query, char *ValueName, char *Value)
{
    char path[PATH_MAX], scope[16], *f[4], *nf[4];
    lines_t l;
    int i, rc;

    snprintf(scope, sizeof scope, "%d", Scope);
    nf[0] = scope;
    nf[1] = (char *)(Query ? Query : "");
    nf[2] = (char *)(ValueName ? ValueName : "");
    nf[3] = (char *)(Value ? Value : "");
    LOCK();
    data_file(path, "records/options.txt");
    load_lines(path, &l);
    for (i = 0; i < l.n; i++) {
        split_record(l.line[i], f, 4);
        rc = atoi(f[0]) == Scope && strcasecmp(f[1], nf[1]) == 0 && strcasecmp(f[2], nf[2]) == 0;
        free(f[0]);
        if (rc) break;
    }
    if (i < l.n) {
        free(l.line[i]);
        l.line[i] = join_record(nf, 4);
    } else {
        add_line(&l, join_record(nf, 4));
    }
    rc = save_lines(path, &l) == 0;
    free_lines(&l);
    UNLOCK();
    vb_string_done(Query);
    vb_string_done(ValueName);
    vb_string_done(Value);
    return rc;
}

/* Everything is on this machine: there is no other host to select. */
API int SetCurrentHost(const char *CurrentHost)
{
    return 1;
}

/* No licence is ever granted, whatever the service. */
API int LicenseGranted(int dwService)
{
    return 0;
}
