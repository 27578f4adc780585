/* Stand-in for MEAILG.DLL, the mail server's login library (CylaTia/src/Login.vb):
   LoginGet and LoginEdit over $WEBMAIL_DATA/records/logins.txt.

   One login a line, fields in ILOGINTYPE order separated by a tab (\t, \n and \\ escape a tab,
   a line break and a backslash inside a value), integers in decimal:
     UserName <TAB> Password <TAB> Description <TAB> Account <TAB> Rights <TAB> Status <TAB>
     LastAttempt <TAB> LastSuccessfulLogin <TAB> LoginAttempts
   UserName is "mailbox@postoffice" and Account the post office. Example:
     user@po	secret	Sample user	po		1	0	0	0 */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

typedef struct {
    char UserName[256], Password[128], Description[256], Account[256], Rights[64];
    int Status, LastAttempt, LastSuccessfulLogin, LoginAttempts;
} ILOGINTYPE;

#define NF 9

static void from_fields(char **f, ILOGINTYPE *r)
{
    set_field(r->UserName, sizeof r->UserName, f[0]);
    set_field(r->Password, sizeof r->Password, f[1]);
    set_field(r->Description, sizeof r->Description, f[2]);
    set_field(r->Account, sizeof r->Account, f[3]);
    set_field(r->Rights, sizeof r->Rights, f[4]);
    r->Status = atoi(f[5]);
    r->LastAttempt = atoi(f[6]);
    r->LastSuccessfulLogin = atoi(f[7]);
    r->LoginAttempts = atoi(f[8]);
}

static char *to_line(const ILOGINTYPE *r)
{
    char n[4][16], *f[NF] = { (char *)r->UserName, (char *)r->Password, (char *)r->Description,
                              (char *)r->Account, (char *)r->Rights, n[0], n[1], n[2], n[3] };
    sprintf(n[0], "%d", r->Status);
    sprintf(n[1], "%d", r->LastAttempt);
    sprintf(n[2], "%d", r->LastSuccessfulLogin);
    sprintf(n[3], "%d", r->LoginAttempts);
    return join_record(f, NF);
}

/* Index of the login named UserName (and with Password, when one is given), or -1. */
static int find(const lines_t *l, const char *user, const char *password, ILOGINTYPE *out)
{
    char *f[NF];
    int i, hit;

    for (i = 0; i < l->n; i++) {
        split_record(l->line[i], f, NF);
        hit = strcasecmp(f[0], user) == 0 && (!*password || strcmp(f[1], password) == 0);
        if (hit && out) from_fields(f, out);
        free(f[0]);
        if (hit) return i;
    }
    return -1;
}

/* 1 found (the record filled in), 0 not found, -1 when the record file cannot be read. */
API int LoginGet(ILOGINTYPE *lpLogin)
{
    char path[PATH_MAX];
    lines_t l;
    int rc = -1;

    LOCK();
    data_file(path, "records/logins.txt");
    if (load_lines(path, &l) == 0)
        rc = find(&l, lpLogin->UserName, lpLogin->Password, lpLogin) >= 0;
    free_lines(&l);
    UNLOCK();
    return rc;
}

/* Replaces the login named by TargetLogin's UserName with NewLogin; 1 on success, 0 when there is
   no such login, -1 when the record file cannot be read or written. */
API int LoginEdit(ILOGINTYPE *TargetLogin, ILOGINTYPE *NewLogin)
{
    char path[PATH_MAX];
    lines_t l;
    int i, rc = -1;

    LOCK();
    data_file(path, "records/logins.txt");
    if (load_lines(path, &l) == 0) {
        rc = 0;
        if ((i = find(&l, TargetLogin->UserName, "", NULL)) >= 0) {
            free(l.line[i]);
            l.line[i] = to_line(NewLogin);
            rc = save_lines(path, &l) == 0 ? 1 : -1;
        }
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}
