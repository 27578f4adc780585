/* Stand-in for MEAIMB.DLL, the mail server's mailbox library (001_CylaTia/src/Mailbox.vb):
   MailboxGet and MailboxEdit over $WEBMAIL_DATA/records/mailboxes.txt.

   One mailbox a line, fields in IMAILBOXTYPE order separated by a tab (\t, \n and \\ escape a
   tab, a line break and a backslash inside a value), integers in decimal:
     Postoffice <TAB> Mailbox <TAB> RedirectAddress <TAB> RedirectStatus <TAB> Size <TAB> Limit <TAB> Status
   Postoffice and Mailbox are the key and compare case-insensitively. Example:
     po	user		0	0	0	1 */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

typedef struct {
    char Postoffice[256], Mailbox[256], RedirectAddress[512];
    int RedirectStatus, Size, Limit, Status;
} IMAILBOXTYPE;

#define NF 7

static void from_fields(char **f, IMAILBOXTYPE *r)
{
    set_field(r->Postoffice, sizeof r->Postoffice, f[0]);
    set_field(r->Mailbox, sizeof r->Mailbox, f[1]);
    set_field(r->RedirectAddress, sizeof r->RedirectAddress, f[2]);
    r->RedirectStatus = atoi(f[3]);
    r->Size = atoi(f[4]);
    r->Limit = atoi(f[5]);
    r->Status = atoi(f[6]);
}

static char *to_line(const IMAILBOXTYPE *r)
{
    char n[4][16], *f[NF] = { (char *)r->Postoffice, (char *)r->Mailbox, (char *)r->RedirectAddress,
                              n[0], n[1], n[2], n[3] };
    sprintf(n[0], "%d", r->RedirectStatus);
    sprintf(n[1], "%d", r->Size);
    sprintf(n[2], "%d", r->Limit);
    sprintf(n[3], "%d", r->Status);
    return join_record(f, NF);
}

static int find(const lines_t *l, const IMAILBOXTYPE *key, IMAILBOXTYPE *out)
{
    char *f[NF];
    int i, hit;

    for (i = 0; i < l->n; i++) {
        split_record(l->line[i], f, NF);
        hit = strcasecmp(f[0], key->Postoffice) == 0 && strcasecmp(f[1], key->Mailbox) == 0;
        if (hit && out) from_fields(f, out);
        free(f[0]);
        if (hit) return i;
    }
    return -1;
}

/* 1 found (the record filled in), 0 not found or no record file. */
API int MailboxGet(IMAILBOXTYPE *lpMailbox)
{
    char path[PATH_MAX];
    lines_t l;
    int rc;

    LOCK();
    data_file(path, "records/mailboxes.txt");
    load_lines(path, &l);
    rc = find(&l, lpMailbox, lpMailbox) >= 0;
    free_lines(&l);
    UNLOCK();
    return rc;
}

/* Replaces the mailbox found by TargetMailbox's key with NewMailbox; 1 on success. */
API int MailboxEdit(IMAILBOXTYPE *TargetMailbox, IMAILBOXTYPE *NewMailbox)
{
    char path[PATH_MAX];
    lines_t l;
    int i, rc = 0;

    LOCK();
    data_file(path, "records/mailboxes.txt");
    load_lines(path, &l);
    if ((i = find(&l, TargetMailbox, NULL)) >= 0) {
        free(l.line[i]);
        l.line[i] = to_line(NewMailbox);
        rc = save_lines(path, &l) == 0;
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}
