/* Stand-in for MEAIMF.DLL, the mail server's mail filter library (001_CylaTia/src/Filter.vb,
   Criteria.vb, Task.vb): FilterGet, FindFirst, FindNext, Add, Edit and Remove, and CriteriaGet,
   Add, Edit and TaskGet, Add, Edit, over three record files in $WEBMAIL_DATA/records:
     filters.txt   FilterEntryID, CriteriaID, ActionID, Status, Description, Note, Postoffice,
                   Mailbox, Order, Logic, ScoreMode, Score        (key FilterEntryID)
     criteria.txt  CriteriaID, RuleID, Values, Status, CriteriaType, Description, Frequency,
                   Postoffice, Mailbox                            (key CriteriaID, RuleID)
     tasks.txt     ActionID, TaskID, Values, Status, TaskType, Description, Postoffice, Mailbox
                                                                  (key ActionID, TaskID)
   One record a line, fields in the order of the VB structure separated by a tab (\t, \n and \\
   escape a tab, a line break and a backslash inside a value), integers in decimal. Postoffice and
   Mailbox belong to every key. A search matches the records whose key fields equal
   (case-insensitively) every key field the caller filled in; empty fields match anything.
   FindNext goes on after the last record of the same kind found by this thread's previous call. An
   Edit keeps the stored value of a key field the new record leaves empty (the wrappers send no
   Postoffice or Mailbox with it). Example filter:
     FLT1	CRT1	CRT1	1	From the boss		po	user	0		0	0 */
#include <limits.h>
#include <stddef.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

typedef struct {
    char FilterEntryID[128], CriteriaID[128], ActionID[128];
    int Status;
    char Description[128], Note[1024], Postoffice[128], Mailbox[128];
    int Order;
    char Logic[1024];
    int ScoreMode, Score;
} IFILTERENTRYTYPE;

typedef struct {
    char CriteriaID[128], RuleID[128], Values[2048];
    int Status;
    char CriteriaType[128], Description[128];
    int Frequency;
    char Postoffice[128], Mailbox[128];
} ICRITERIAENTRYTYPE;

typedef struct {
    char ActionID[128], TaskID[128], Values[128];
    int Status;
    char TaskType[128], Description[1024], Postoffice[128], Mailbox[128];
} ITASKENTRYTYPE;

typedef struct { size_t off; int size; } field_t; /* size 0: an Integer */
#define S(t, m) { offsetof(t, m), sizeof ((t *)0)->m }
#define I(t, m) { offsetof(t, m), 0 }
#define MAXF 12

typedef struct {
    const char *file;
    const field_t *f;
    int nf, key[4], nkey;
} kind_t;

static const field_t filter_fields[] = {
    S(IFILTERENTRYTYPE, FilterEntryID), S(IFILTERENTRYTYPE, CriteriaID), S(IFILTERENTRYTYPE, ActionID),
    I(IFILTERENTRYTYPE, Status), S(IFILTERENTRYTYPE, Description), S(IFILTERENTRYTYPE, Note),
    S(IFILTERENTRYTYPE, Postoffice), S(IFILTERENTRYTYPE, Mailbox), I(IFILTERENTRYTYPE, Order),
    S(IFILTERENTRYTYPE, Logic), I(IFILTERENTRYTYPE, ScoreMode), I(IFILTERENTRYTYPE, Score) };
static const field_t criteria_fields[] = {
    S(ICRITERIAENTRYTYPE, CriteriaID), S(ICRITERIAENTRYTYPE, RuleID), S(ICRITERIAENTRYTYPE, Values),
    I(ICRITERIAENTRYTYPE, Status), S(ICRITERIAENTRYTYPE, CriteriaType), S(ICRITERIAENTRYTYPE, Description),
    I(ICRITERIAENTRYTYPE, Frequency), S(ICRITERIAENTRYTYPE, Postoffice), S(ICRITERIAENTRYTYPE, Mailbox) };
static const field_t task_fields[] = {
    S(ITASKENTRYTYPE, ActionID), S(ITASKENTRYTYPE, TaskID), S(ITASKENTRYTYPE, Values), I(ITASKENTRYTYPE, Status),
    S(ITASKENTRYTYPE, TaskType), S(ITASKENTRYTYPE, Description), S(ITASKENTRYTYPE, Postoffice),
    S(ITASKENTRYTYPE, Mailbox) };

static const kind_t filters = { "records/filters.txt", filter_fields, 12, { 0, 6, 7 }, 3 };
static const kind_t criteria = { "records/criteria.txt", criteria_fields, 9, { 0, 1, 7, 8 }, 4 };
static const kind_t tasks = { "records/tasks.txt", task_fields, 8, { 0, 1, 6, 7 }, 4 };

static __thread int last_found[3] = { -1, -1, -1 };

static void from_fields(const kind_t *k, char **f, char *r)
{
    int i;
    for (i = 0; i < k->nf; i++)
        if (k->f[i].size) set_field(r + k->f[i].off, k->f[i].size, f[i]);
        else *(int *)(r + k->f[i].off) = atoi(f[i]);
}

static char *to_line(const kind_t *k, const char *r)
{
    char n[MAXF][16], *f[MAXF];
    int i;

    for (i = 0; i < k->nf; i++) {
        f[i] = n[i];
        if (k->f[i].size) f[i] = (char *)r + k->f[i].off;
        else sprintf(n[i], "%d", *(const int *)(r + k->f[i].off));
    }
    return join_record(f, k->nf);
}

/* Index of the first record at or after from whose key matches key's filled-in fields, or -1;
   out (when given) gets the record. */
static int find(const kind_t *k, const lines_t *l, const char *key, int from, char *out)
{
    char *f[MAXF];
    const char *want;
    int i, j, hit;

    for (i = from; i < l->n; i++) {
        split_record(l->line[i], f, k->nf);
        for (hit = 1, j = 0; j < k->nkey && hit; j++) {
            want = key + k->f[k->key[j]].off;
            hit = !*want || strcasecmp(want, f[k->key[j]]) == 0;
        }
        if (hit && out) from_fields(k, f, out);
        free(f[0]);
        if (hit) return i;
    }
    return -1;
}

/* Get (from 0) and FindNext (from the last record found): 1 found (the record filled in). */
static int find_from(const kind_t *k, int *last, char *r, int next)
{
    char path[PATH_MAX];
    lines_t l;
    int i;

    LOCK();
    data_file(path, k->file);
    load_lines(path, &l);
    i = find(k, &l, r, next ? *last + 1 : 0, r);
    *last = i >= 0 ? i : l.n;
    free_lines(&l);
    UNLOCK();
    return i >= 0;
}

/* Add (target NULL): appends r unless its key is taken. Edit: replaces target's record with r.
   Remove (r NULL): deletes target's record. 1 on success. */
static int change(const kind_t *k, const char *target, char *r)
{
    char path[PATH_MAX], *f[MAXF];
    lines_t l;
    int i, j, rc = 0;

    LOCK();
    data_file(path, k->file);
    load_lines(path, &l);
    i = find(k, &l, target ? target : r, 0, NULL);
    if (!target && i < 0) {
        add_line(&l, to_line(k, r));
        rc = 1;
    } else if (target && i >= 0 && r) {
        split_record(l.line[i], f, k->nf);
        for (j = 0; j < k->nkey; j++)
            if (!r[k->f[k->key[j]].off]) set_field(r + k->f[k->key[j]].off, k->f[k->key[j]].size, f[k->key[j]]);
        free(f[0]);
        free(l.line[i]);
        l.line[i] = to_line(k, r);
        rc = 1;
    } else if (target && i >= 0) {
        del_line(&l, i);
        rc = 1;
    }
    if (rc) rc = save_lines(path, &l) == 0;
    free_lines(&l);
    UNLOCK();
    return rc;
}

API int FilterGet(IFILTERENTRYTYPE *lpFilter) { return find_from(&filters, &last_found[0], (char *)lpFilter, 0); }
API int FilterFindFirst(IFILTERENTRYTYPE *lpFilter) { return find_from(&filters, &last_found[0], (char *)lpFilter, 0); }
API int FilterFindNext(IFILTERENTRYTYPE *lpFilter) { return find_from(&filters, &last_found[0], (char *)lpFilter, 1); }
API int FilterAdd(IFILTERENTRYTYPE *lpFilter) { return change(&filters, NULL, (char *)lpFilter); }
API int FilterEdit(IFILTERENTRYTYPE *TargetFilter, IFILTERENTRYTYPE *NewFilter)
{
    return change(&filters, (char *)TargetFilter, (char *)NewFilter);
}
API int FilterRemove(IFILTERENTRYTYPE *lpFilter) { return change(&filters, (char *)lpFilter, NULL); }

API int CriteriaGet(ICRITERIAENTRYTYPE *lpCriteria) { return find_from(&criteria, &last_found[1], (char *)lpCriteria, 0); }
API int CriteriaAdd(ICRITERIAENTRYTYPE *lpCriteria) { return change(&criteria, NULL, (char *)lpCriteria); }
API int CriteriaEdit(ICRITERIAENTRYTYPE *TargetCriteria, ICRITERIAENTRYTYPE *NewCriteria)
{
    return change(&criteria, (char *)TargetCriteria, (char *)NewCriteria);
}

API int TaskGet(ITASKENTRYTYPE *lpTask) { return find_from(&tasks, &last_found[2], (char *)lpTask, 0); }
API int TaskAdd(ITASKENTRYTYPE *lpTask) { return change(&tasks, NULL, (char *)lpTask); }
API int TaskEdit(ITASKENTRYTYPE *TargetTask, ITASKENTRYTYPE *NewTask)
{
    return change(&tasks, (char *)TargetTask, (char *)NewTask);
}
