/* Stand-in for MEAICP.DLL, the mail server's calendar library (CylaTia/src/AppointmentItems.vb,
   Appointments/AppointmentItem.vb, Appointments/FreeBusy.vb).

   The appointment index is $WEBMAIL_DATA/records/appointments.txt, one appointment a line, fields
   in IAPPOINTMENTTYPE order separated by a tab (\t, \n and \\ escape a tab, a line break and a
   backslash inside a value), times in seconds since 1/1/1970 as the caller gives them:
     Mailbox <TAB> Postoffice <TAB> StartTime <TAB> FinishTime <TAB> MessageID <TAB> Period
   Period is the key the caller files it under: "Yyy", "YyyMmm" or "YyyMmmDdd". Example:
     demo	example.com	1772701200	1772706600	0A1B...MAI	Y26M03D05
   Get, FindFirst, FindNext, Edit (its target) and Remove take the records whose Mailbox,
   Postoffice, MessageID and Period equal (case-insensitively) the ones the caller filled in; empty
   fields match anything and the times are not compared. FindNext goes on after the record found
   by this thread's previous FindFirst or FindNext. Add refuses a second record with the same
   Mailbox, Postoffice and MessageID.

   An appointment's content is the file $WEBMAIL_DATA/calendar/<Postoffice>/<Mailbox>/<MessageID>.
   WriteFirstChunk writes ItemData as the whole file, WriteNextChunk appends it. GetFirstChunk
   reads from the start, GetNextChunk goes on where this thread's last read of the same item
   stopped (0 once all is read); a chunk is at most 8191 bytes, cut before a whole character,
   with its length in ItemDataSize. GetSize and GetCurrentOffset give the file's length and the
   read position in ItemDataSize. Delete removes the file.

   GetFreeBusyData: the period (as above) split into Interval-minute intervals from its first
   day's midnight, one character each, "1" where an appointment of the mailbox (whatever period
   it is filed under) overlaps the interval, else "0". ItemData holds chunk number Sequence
   (from 0) of 8191 characters, ItemDataSize its length; 0 past the end or for a period or
   interval that gives none.

   SetCurrentHost: everything is on this machine. Each function returns 1 on success, 0
   otherwise. */
#define _GNU_SOURCE
#include <errno.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>
#include "common.h"

typedef struct {
    char Mailbox[256], Postoffice[256];
    int StartTime, FinishTime;
    char MessageID[64], Period[64];
} IAPPOINTMENTTYPE;

typedef struct {
    char Mailbox[256], Postoffice[256], MessageID[64], ItemData[8192];
    int ItemDataSize;
} IAPPOINTMENTITEMTYPE;

typedef struct {
    char Mailbox[256], Postoffice[256], Period[64];
    int Interval;
    char ItemData[8192];
    int ItemDataSize, Sequence;
} IFREEBUSYTYPE;

#define NF 6
#define CHUNK 8191

static __thread int last_found = -1;
/* The item this thread last read and where that read stopped. */
static __thread char read_item[PATH_MAX];
static __thread long read_offset;

API int SetCurrentHost(const char *CurrentHost)
{
    return 1;
}

static int field_matches(const char *want, const char *have)
{
    return !*want || strcasecmp(want, have) == 0;
}

static int record_matches(char **f, const IAPPOINTMENTTYPE *a)
{
    return field_matches(a->Mailbox, f[0]) && field_matches(a->Postoffice, f[1]) &&
           field_matches(a->MessageID, f[4]) && field_matches(a->Period, f[5]);
}

static void from_fields(char **f, IAPPOINTMENTTYPE *a)
{
    set_field(a->Mailbox, sizeof a->Mailbox, f[0]);
    set_field(a->Postoffice, sizeof a->Postoffice, f[1]);
    a->StartTime = atoi(f[2]);
    a->FinishTime = atoi(f[3]);
    set_field(a->MessageID, sizeof a->MessageID, f[4]);
    set_field(a->Period, sizeof a->Period, f[5]);
}

static char *to_line(const IAPPOINTMENTTYPE *a)
{
    char n[2][16], *f[NF] = { (char *)a->Mailbox, (char *)a->Postoffice, n[0], n[1],
                              (char *)a->MessageID, (char *)a->Period };
    sprintf(n[0], "%d", a->StartTime);
    sprintf(n[1], "%d", a->FinishTime);
    return join_record(f, NF);
}

/* Index of the first record at or after from that matches a (filled in with it when out), or -1. */
static int find(const lines_t *l, int from, const IAPPOINTMENTTYPE *a, IAPPOINTMENTTYPE *out)
{
    char *f[NF];
    int i, hit;

    for (i = from; i < l->n; i++) {
        split_record(l->line[i], f, NF);
        hit = record_matches(f, a);
        if (hit && out) from_fields(f, out);
        free(f[0]);
        if (hit) return i;
    }
    return -1;
}

static void index_file(char *path)
{
    data_file(path, "records/appointments.txt");
}

API int AppointmentGet(IAPPOINTMENTTYPE *lpAppointment)
{
    char path[PATH_MAX];
    lines_t l;
    int rc;

    LOCK();
    index_file(path);
    load_lines(path, &l);
    rc = find(&l, 0, lpAppointment, lpAppointment) >= 0;
    free_lines(&l);
    UNLOCK();
    return rc;
}

static int find_from(IAPPOINTMENTTYPE *a, int from)
{
    char path[PATH_MAX];
    lines_t l;
    int i;

    LOCK();
    index_file(path);
    load_lines(path, &l);
    i = find(&l, from, a, a);
    last_found = i >= 0 ? i : l.n; /* when none is found, FindNext finds nothing more */
    free_lines(&l);
    UNLOCK();
    return i >= 0;
}

API int AppointmentFindFirst(IAPPOINTMENTTYPE *lpAppointment)
{
    return find_from(lpAppointment, 0);
}

API int AppointmentFindNext(IAPPOINTMENTTYPE *lpAppointment)
{
    return find_from(lpAppointment, last_found + 1);
}

API int AppointmentAdd(IAPPOINTMENTTYPE *lpAppointment)
{
    IAPPOINTMENTTYPE key = *lpAppointment;
    char path[PATH_MAX];
    lines_t l;
    int rc = 0;

    if (!*key.Mailbox || !*key.Postoffice || !*key.MessageID) return 0;
    key.Period[0] = 0;
    LOCK();
    index_file(path);
    load_lines(path, &l);
    if (find(&l, 0, &key, NULL) < 0) {
        add_line(&l, to_line(lpAppointment));
        rc = save_lines(path, &l) == 0;
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}

/* Replaces the first record matching target with replacement, or removes it (no replacement). */
static int change(const IAPPOINTMENTTYPE *target, const IAPPOINTMENTTYPE *replacement)
{
    char path[PATH_MAX];
    lines_t l;
    int i, rc = 0;

    LOCK();
    index_file(path);
    load_lines(path, &l);
    if ((i = find(&l, 0, target, NULL)) >= 0) {
        if (replacement) {
            free(l.line[i]);
            l.line[i] = to_line(replacement);
        } else {
            del_line(&l, i);
        }
        rc = save_lines(path, &l) == 0;
    }
    free_lines(&l);
    UNLOCK();
    return rc;
}

API int AppointmentEdit(IAPPOINTMENTTYPE *TargetAppointment, IAPPOINTMENTTYPE *NewAppointment)
{
    return change(TargetAppointment, NewAppointment);
}

API int AppointmentRemove(IAPPOINTMENTTYPE *lpAppointment)
{
    return change(lpAppointment, NULL);
}

/* $WEBMAIL_DATA/calendar/<Postoffice>/<Mailbox>/<MessageID>; 0 when a part is empty or holds a
   path separator. With dirs, the folders are created. */
static int item_file(const IAPPOINTMENTITEMTYPE *it, char *out, int dirs)
{
    char rel[PATH_MAX];
    const char *part[3] = { it->Postoffice, it->Mailbox, it->MessageID };
    int i;

    for (i = 0; i < 3; i++)
        if (!*part[i] || strpbrk(part[i], "/\\") || strcmp(part[i], "..") == 0) return 0;
    snprintf(rel, sizeof rel, "calendar/%s/%s", it->Postoffice, it->Mailbox);
    data_file(out, rel);
    if (dirs) {
        data_file(rel, "calendar");
        mkdir(rel, 0777);
        snprintf(rel + strlen(rel), sizeof rel - strlen(rel), "/%s", it->Postoffice);
        mkdir(rel, 0777);
        mkdir(out, 0777);
    }
    snprintf(out + strlen(out), PATH_MAX - strlen(out), "/%s", it->MessageID);
    return 1;
}

static int utf8_lead(unsigned char c)
{
    return (c & 0xC0) != 0x80;
}

/* Reads the chunk at offset into ItemData; 1 when the file is there (and, for a next chunk,
   something was left to read). */
static int read_chunk(IAPPOINTMENTITEMTYPE *it, long offset, int first)
{
    char path[PATH_MAX];
    size_t n;
    FILE *fp;

    it->ItemData[0] = 0;
    it->ItemDataSize = 0;
    if (!item_file(it, path, 0) || !(fp = fopen(path, "rb"))) return 0;
    fseek(fp, offset, SEEK_SET);
    n = fread(it->ItemData, 1, CHUNK, fp);
    /* a chunk that fills up ends before a character cut in two */
    if (n == CHUNK && fgetc(fp) != EOF)
        while (n > 0 && !utf8_lead((unsigned char)it->ItemData[n])) n--;
    fclose(fp);
    it->ItemData[n] = 0;
    it->ItemDataSize = (int)n;
    snprintf(read_item, sizeof read_item, "%s", path);
    read_offset = offset + (long)n;
    return first || n > 0;
}

API int AppointmentItemGetFirstChunk(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    return read_chunk(lpAppointmentItem, 0, 1);
}

API int AppointmentItemGetNextChunk(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    char path[PATH_MAX];

    if (!item_file(lpAppointmentItem, path, 0) || strcmp(path, read_item) != 0) {
        lpAppointmentItem->ItemData[0] = 0;
        lpAppointmentItem->ItemDataSize = 0;
        return 0;
    }
    return read_chunk(lpAppointmentItem, read_offset, 0);
}

API int AppointmentItemGetSize(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    char path[PATH_MAX];
    struct stat st;

    if (!item_file(lpAppointmentItem, path, 0) || stat(path, &st) != 0) return 0;
    lpAppointmentItem->ItemDataSize = (int)st.st_size;
    return 1;
}

API int AppointmentItemGetCurrentOffset(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    char path[PATH_MAX];

    if (!item_file(lpAppointmentItem, path, 0)) return 0;
    lpAppointmentItem->ItemDataSize = strcmp(path, read_item) == 0 ? (int)read_offset : 0;
    return 1;
}

static int write_chunk(IAPPOINTMENTITEMTYPE *it, const char *mode)
{
    char path[PATH_MAX];
    size_t n = strnlen(it->ItemData, sizeof it->ItemData);
    FILE *fp;
    int rc;

    LOCK();
    rc = item_file(it, path, 1) && (fp = fopen(path, mode)) != NULL;
    if (rc) {
        rc = fwrite(it->ItemData, 1, n, fp) == n;
        rc = fclose(fp) == 0 && rc;
    }
    UNLOCK();
    it->ItemDataSize = rc ? (int)n : 0;
    return rc;
}

API int AppointmentItemWriteFirstChunk(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    return write_chunk(lpAppointmentItem, "wb");
}

API int AppointmentItemWriteNextChunk(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    return write_chunk(lpAppointmentItem, "ab");
}

API int AppointmentItemDelete(IAPPOINTMENTITEMTYPE *lpAppointmentItem)
{
    char path[PATH_MAX];

    return item_file(lpAppointmentItem, path, 0) && unlink(path) == 0;
}

/* The period's first second and its length in seconds; 0 for a key that is not "Yyy",
   "YyyMmm" or "YyyMmmDdd". */
static int period_span(const char *period, time_t *start, long *seconds)
{
    int y, m = 0, d = 0, n = 0;
    const char *p = period;
    struct tm t = { 0 }, e;

    if (sscanf(p, "Y%2d%n", &y, &n) != 1) return 0;
    p += n;
    if (*p == 'M') {
        if (sscanf(p, "M%2d%n", &m, &n) != 1) return 0;
        p += n;
        if (*p == 'D') {
            if (sscanf(p, "D%2d%n", &d, &n) != 1) return 0;
            p += n;
        }
    }
    if (*p) return 0;
    if (m < 0 || m > 12 || d < 0 || d > 31) return 0;
    t.tm_year = 100 + y;
    t.tm_mon = m ? m - 1 : 0;
    t.tm_mday = d ? d : 1;
    e = t;
    if (d) e.tm_mday++;
    else if (m) e.tm_mon++;
    else e.tm_year++;
    *start = timegm(&t);
    *seconds = (long)(timegm(&e) - *start);
    return 1;
}

API int GetFreeBusyData(IFREEBUSYTYPE *lpFreeBusy)
{
    IFREEBUSYTYPE *fb = lpFreeBusy;
    char path[PATH_MAX], *f[NF];
    time_t start;
    long seconds, count, first, i, s, e, from, to;
    lines_t l;
    int j;

    fb->ItemData[0] = 0;
    fb->ItemDataSize = 0;
    if (fb->Interval <= 0 || fb->Sequence < 0 || !period_span(fb->Period, &start, &seconds)) return 0;
    count = (seconds + fb->Interval * 60L - 1) / (fb->Interval * 60L);
    first = (long)fb->Sequence * CHUNK;
    if (first >= count) return 0;
    if (count - first < CHUNK) count -= first; else count = CHUNK;
    memset(fb->ItemData, '0', count);
    fb->ItemData[count] = 0;
    LOCK();
    index_file(path);
    load_lines(path, &l);
    for (j = 0; j < l.n; j++) {
        split_record(l.line[j], f, NF);
        if (strcasecmp(f[0], fb->Mailbox) == 0 && strcasecmp(f[1], fb->Postoffice) == 0) {
            s = atol(f[2]) - (long)start;
            e = atol(f[3]) - (long)start;
            /* intervals first .. first + count - 1 that [s, e) overlaps */
            from = s <= 0 ? 0 : s / (fb->Interval * 60L);
            to = e <= 0 ? -1 : (e - 1) / (fb->Interval * 60L);
            for (i = from > first ? from : first; i <= to && i < first + count; i++)
                fb->ItemData[i - first] = '1';
        }
        free(f[0]);
    }
    free_lines(&l);
    UNLOCK();
    fb->ItemDataSize = (int)count;
    return 1;
}
