/* Stand-in for MEAIPC.DLL, the mail server's POP retrieval library (001_CylaTia/src/POPRetriever.vb):
   POPRetreiverGet, FindFirst, FindNext, Add, Edit and Remove over
   $WEBMAIL_DATA/records/popretrievers.txt.

   One remote POP3 account a line, fields in IPOPRETREIVERTYPE order separated by a tab (\t, \n and
   \\ escape a tab, a line break and a backslash inside a value), integers in decimal:
     Status <TAB> LocalPostoffice <TAB> LocalMailbox <TAB> MailServer <TAB> Port <TAB> APOP <TAB>
     LeaveOnServer <TAB> UserName <TAB> Password <TAB> DownloadNewOnly <TAB> CheckEvery <TAB>
     LastUsed <TAB> DownloadedMessagesFile
   The key is LocalPostoffice, LocalMailbox, MailServer, Port and UserName. A search matches the
   records whose key fields equal (strings case-insensitively) every key field the caller filled
   in; an empty string or a Port of -1 matches anything. FindNext goes on after the last record
   found by this thread's previous FindFirst or FindNext. Example:
     1	po	user	pop.example.net	110	0	1	remote	secret	1	0	0	 */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

typedef struct {
    int Status;
    char LocalPostoffice[128], LocalMailbox[64], MailServer[512];
    int Port, APOP, LeaveOnServer;
    char UserName[128], Password[64];
    int DownloadNewOnly, CheckEvery, LastUsed;
    char DownloadedMessagesFile[64];
} IPOPRETREIVERTYPE;

#define NF 13

static __thread int last_found = -1;

static void from_fields(char **f, IPOPRETREIVERTYPE *r)
{
    r->Status = atoi(f[0]);
    set_field(r->LocalPostoffice, sizeof r->LocalPostoffice, f[1]);
    set_field(r->LocalMailbox, sizeof r->LocalMailbox, f[2]);
    set_field(r->MailServer, sizeof r->MailServer, f[3]);
    r->Port = atoi(f[4]);
    r->APOP = atoi(f[5]);
    r->LeaveOnServer = atoi(f[6]);
    set_field(r->UserName, sizeof r->UserName, f[7]);
    set_field(r->Password, sizeof r->Password, f[8]);
    r->DownloadNewOnly = atoi(f[9]);
    r->CheckEvery = atoi(f[10]);
    r->LastUsed = atoi(f[11]);
    set_field(r->DownloadedMessagesFile, sizeof r->DownloadedMessagesFile, f[12]);
}

static char *to_line(const IPOPRETREIVERTYPE *r)
{
    char n[7][16], *f[NF] = { n[0], (char *)r->LocalPostoffice, (char *)r->LocalMailbox, (char *)r->MailServer,
                              n[1], n[2], n[3], (char *)r->UserName, (char *)r->Password, n[4], n[5], n[6],
                              (char *)r->DownloadedMessagesFile };
    sprintf(n[0], "%d", r->Status);
    sprintf(n[1], "%d", r->Port);
    sprintf(n[2], "%d", r->APOP);
    sprintf(n[3], "%d", r->LeaveOnServer);
    sprintf(n[4], "%d", r->DownloadNewOnly);
    sprintf(n[5], "%d", r->CheckEvery);
    sprintf(n[6], "%d", r->LastUsed);
    return join_record(f, NF);
}

static int text_matches(const char *want, const char *have)
{
    return !*want || strcasecmp(want, have) == 0;
}

/* Index of the first record at or after from whose key matches key's filled-in fields, or -1;
   out (when given) gets the record. */
static int find(const lines_t *l, const IPOPRETREIVERTYPE *key, int from, IPOPRETREIVERTYPE *out)
{
    char *f[NF];
    int i, hit;

    for (i = from; i < l->n; i++) {
        split_record(l->line[i], f, NF);
        hit = text_matches(key->LocalPostoffice, f[1]) && text_matches(key->LocalMailbox, f[2]) &&
              text_matches(key->MailServer, f[3]) && (key->Port == -1 || key->Port == atoi(f[4])) &&
              text_matches(key->UserName, f[7]);
        if (hit && out) from_fields(f, out);
        free(f[0]);
        if (hit) return i;
    }
    return -1;
}

static int find_from(IPOPRETREIVERTYPE *r, int from)
{
    char path[PATH_MAX];
    lines_t l;
    int i;

    LOCK();
    data_file(path, "records/popretrievers.txt");
    load_lines(path, &l);
    i = find(&l, r, from, r);
    last_found = i >= 0 ? i : l.n;
    free_lines(&l);
    UNLOCK();
    return i >= 0;
}

/* 1 found (the record filled in), 0 not found. */
API int POPRetreiverGet(IPOPRETREIVERTYPE *lpPOPRetreiver)
{
    return find_from(lpPOPRetreiver, 0);
}

API int POPRetreiverFindFirst(IPOPRETREIVERTYPE *lpPOPRetreiver)
{
    return find_from(lpPOPRetreiver, 0);
}

/* 1 found, 0 no more. */
API int POPRetreiverFindNext(IPOPRETREIVERTYPE *lpPOPRetreiver)
{
    return find_from(lpPOPRetreiver, last_found + 1);
}

/* Adds the record; 1 on success, 0 when the mailbox already has an account with the same key. */
API int POPRetreiverAdd(IPOPRETREIVERTYPE *lpPOPRetreiver)
{
    char path[PATH_MAX];
    lines_t l;
    int rc = 0;

    LOCK();
    data_file(path, "records/popretrievers.txt");
    load_lines(path, &l);
    if (find(&l, lpPOPRetreiver, 0, NULL) < 0) {
        add_line(&l, to_line(lpPOPRetreiver));
        rc = save_lines(path, &l) == 0;
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}

/* Replaces the record found by TargetPOPRetreiver's key with NewPOPRetreiver; 1 on success. */
API int POPRetreiverEdit(IPOPRETREIVERTYPE *TargetPOPRetreiver, IPOPRETREIVERTYPE *NewPOPRetreiver)
{
    char path[PATH_MAX];
    lines_t l;
    int i, rc = 0;

    LOCK();
    data_file(path, "records/popretrievers.txt");
    load_lines(path, &l);
    if ((i = find(&l, TargetPOPRetreiver, 0, NULL)) >= 0) {
        free(l.line[i]);
        l.line[i] = to_line(NewPOPRetreiver);
        rc = save_lines(path, &l) == 0;
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}

/* Removes the record found by the key; 1 on success, 0 when there is none. */
API int POPRetreiverRemove(IPOPRETREIVERTYPE *lpPOPRetreiver)
{
    char path[PATH_MAX];
    lines_t l;
    int i, rc = 0;

    LOCK();
    data_file(path, "records/popretrievers.txt");
    load_lines(path, &l);
    if ((i = find(&l, lpPOPRetreiver, 0, NULL)) >= 0) {
        del_line(&l, i);
        rc = save_lines(path, &l) == 0;
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}
