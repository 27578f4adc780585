/* Stand-in for MEAIDP.DLL, the mail server's directory (global address list) library
   (CylaTia/src/Directory.vb, modDirectory.vb): the find functions of both its interfaces over
   $WEBMAIL_DATA/records/directory.txt.

   One entry a line, fields separated by a tab (\t, \n and \\ escape a tab, a line break and a
   backslash inside a value), the IDIRECTORYENTRYTYPE fields first, then any other properties as
   NAME=value:
     Account <TAB> DirectoryEntryID <TAB> DisplayName <TAB> EntryType <TAB> DirectoryLocatorID
     <TAB> MailAddress [<TAB> PR_SURNAME=Doe <TAB> PR_GIVEN_NAME=Jo ...]
   Account is the post office. Example:
     po	user	Jo Doe	1	[SF:po/user]	[SMTP:user@po]	PR_SURNAME=Doe
   Properties by name: POSTOFFICE (Account), DIRECTORYID, DISPLAYNAME or PR_DISPLAY_NAME,
   EMAIL or PR_EMAIL_ADDRESS (the address inside MailAddress's "[SMTP:...]"), MAILBOX and any
   NAME=value of the line; names compare case-insensitively.

   DirectoryFindFirst/Next     the entries whose fields equal (case-insensitively) every field
                               the caller filled in: empty strings and EntryType -1 match anything.
   Directory_ClearFilter       forgets the filter; Directory_SetFilterProperty adds NAME = value.
   Directory_FindFirstEntry/   the entries whose properties equal every filter property; the one
     FindNextEntry, GetEntry   found is the current entry (GetEntry: the first one).
   DirectoryEntry_GetProperty  a property of the current entry: a copy that the caller frees with
                               DirectoryEntry_FreeProperty, and its size with the terminator.
   GetPropertyType             ME_PROPTYPE_STRING (1): every property is text.
   Each returns 1 when something is found, 0 otherwise. FindNext goes on after the entry last
   found by this thread. */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

typedef struct {
    char DirectoryEntryID[256], DisplayName[256], Account[128];
    int EntryType;
    char DirectoryLocatorID[2048], MailAddress[1024];
} IDIRECTORYENTRYTYPE;

#define NF 64          /* fields read from a line */
#define MAX_FILTER 16

static __thread int last_found = -1, last_entry = -1;
static __thread int n_filter, has_current;
static __thread char filter_name[MAX_FILTER][128], filter_value[MAX_FILTER][1024];
static __thread char current[NF][1024]; /* the fields of the current entry */

static int load(lines_t *l)
{
    char path[PATH_MAX];
    data_file(path, "records/directory.txt");
    return load_lines(path, l);
}

/* The value of property name in the fields f of an entry; NULL when it has none. */
static const char *property(char f[][1024], const char *name, char *buf, int size)
{
    const char *p;
    size_t n = strlen(name);
    int i;

    if (!strcasecmp(name, "POSTOFFICE")) return f[0];
    if (!strcasecmp(name, "DIRECTORYID")) return f[1];
    if (!strcasecmp(name, "DISPLAYNAME") || !strcasecmp(name, "PR_DISPLAY_NAME")) return f[2];
    if (!strcasecmp(name, "EMAIL") || !strcasecmp(name, "PR_EMAIL_ADDRESS")) {
        p = f[5];
        if (*p == '[' && strchr(p, ':')) {
            p = strchr(p, ':') + 1;
            snprintf(buf, size, "%.*s", (int)strcspn(p, "]"), p);
            return buf;
        }
        return p;
    }
    if (!strcasecmp(name, "MAILBOX")) return f[1];
    for (i = 6; i < NF; i++)
        if (strncasecmp(f[i], name, n) == 0 && f[i][n] == '=') return f[i] + n + 1;
    return NULL;
}

static void fields(const char *line, char f[][1024])
{
    char *s[NF];
    int i;

    split_record(line, s, NF);
    for (i = 0; i < NF; i++) set_field(f[i], 1024, s[i]);
    free(s[0]);
}

static int field_matches(const char *want, const char *have)
{
    return !*want || strcasecmp(want, have) == 0;
}

/* Old interface: the first entry at index from or after that matches the filled-in fields. */
static int find_record(IDIRECTORYENTRYTYPE *r, int from)
{
    static __thread char f[NF][1024];
    lines_t l;
    int i, rc = 0;

    LOCK();
    load(&l);
    for (i = from; i < l.n && !rc; i++) {
        fields(l.line[i], f);
        if (field_matches(r->Account, f[0]) && field_matches(r->DirectoryEntryID, f[1]) &&
            field_matches(r->DisplayName, f[2]) && (r->EntryType == -1 || r->EntryType == atoi(f[3])) &&
            field_matches(r->DirectoryLocatorID, f[4]) && field_matches(r->MailAddress, f[5])) {
            set_field(r->Account, sizeof r->Account, f[0]);
            set_field(r->DirectoryEntryID, sizeof r->DirectoryEntryID, f[1]);
            set_field(r->DisplayName, sizeof r->DisplayName, f[2]);
            r->EntryType = atoi(f[3]);
            set_field(r->DirectoryLocatorID, sizeof r->DirectoryLocatorID, f[4]);
            set_field(r->MailAddress, sizeof r->MailAddress, f[5]);
            last_found = i;
            rc = 1;
        }
    }
    if (!rc) last_found = l.n;
    free_lines(&l);
    UNLOCK();
    return rc;
}

API int DirectoryFindFirst(IDIRECTORYENTRYTYPE *lpDirectory)
{
    return find_record(lpDirectory, 0);
}

API int DirectoryFindNext(IDIRECTORYENTRYTYPE *lpDirectory)
{
    return find_record(lpDirectory, last_found + 1);
}

/* New interface: the first entry at index from or after that has every filter property. */
static int find_entry(int from)
{
    static __thread char f[NF][1024];
    char buf[1024];
    const char *v;
    lines_t l;
    int i, k, rc = 0;

    LOCK();
    load(&l);
    for (i = from; i < l.n && !rc; i++) {
        fields(l.line[i], f);
        for (k = 0; k < n_filter; k++)
            if (!(v = property(f, filter_name[k], buf, sizeof buf)) || strcasecmp(v, filter_value[k]) != 0) break;
        if (k == n_filter) {
            memcpy(current, f, sizeof current);
            last_entry = i;
            rc = 1;
        }
    }
    if (!rc) last_entry = l.n;
    has_current = rc;
    free_lines(&l);
    UNLOCK();
    return rc;
}

API int Directory_ClearFilter(void)
{
    n_filter = 0;
    return 1;
}

API int Directory_SetFilterProperty(char *PropName, char *PropValue)
{
    if (n_filter >= MAX_FILTER || !PropName) return 0;
    set_field(filter_name[n_filter], sizeof filter_name[0], PropName);
    set_field(filter_value[n_filter], sizeof filter_value[0], PropValue ? PropValue : "");
    n_filter++;
    vb_string_done(PropName);
    vb_string_done(PropValue);
    return 1;
}

API int Directory_FindFirstEntry(void)
{
    return find_entry(0);
}

API int Directory_FindNextEntry(void)
{
    return find_entry(last_entry + 1);
}

API int Directory_GetEntry(void)
{
    return find_entry(0);
}

API int DirectoryEntry_GetProperty(char *ItemKey, char *PropName, char **Result, int *ResultSize)
{
    char buf[1024];
    const char *v = NULL;

    *Result = NULL;
    *ResultSize = 0;
    if (!has_current || !PropName || !(v = property(current, PropName, buf, sizeof buf))) return 0;
    *Result = strdup(v);
    *ResultSize = strlen(v) + 1;
    vb_string_done(PropName);
    return 1;
}

API int DirectoryEntry_FreeProperty(char *lpResult)
{
    free(lpResult);
    return 1;
}

API int GetPropertyType(char *PropName)
{
    return 1; /* ME_PROPTYPE_STRING */
}
