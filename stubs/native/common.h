/* Shared helpers of the C stand-ins for the mail server's admin DLLs and the Windows DLLs:
   data folder paths, the tab-separated record files, the registry text file and the
   post office root. Compiled into every library; only the API functions are exported. */
#ifndef COMMON_H
#define COMMON_H

#include <pthread.h>
#include <stddef.h>

#define API __attribute__((visibility("default")))

extern pthread_mutex_t lib_lock;
#define LOCK() pthread_mutex_lock(&lib_lock)
#define UNLOCK() pthread_mutex_unlock(&lib_lock)

/* $WEBMAIL_DATA/name in out (PATH_MAX bytes). */
void data_file(char *out, const char *name);
/* Turns every "\" into "/" in place. */
void fix_slashes(char *s);
/* Copies src into a fixed ANSI field of size bytes, always terminated. */
void set_field(char *dst, int size, const char *src);

/* Mono copies a VB "ByVal x As String" argument of a Declare back into the VB string after the
   call by decoding as many bytes of the buffer as the string had characters (UTF-16 units). With
   non-ASCII text that count can end inside a UTF-8 character and Mono throws ArgumentException.
   Called on such an argument once it has been used, this clears the bytes from the last whole
   character up to that count, so the copy back is the text's start followed by Chr(0)s (an
   ASCII argument is left as it is). */
void vb_string_done(char *s);

/* A text file as lines (without line ends). load_lines returns -1 when the file cannot be read. */
typedef struct { char **line; int n; } lines_t;
int load_lines(const char *path, lines_t *l);
int save_lines(const char *path, const lines_t *l);
void add_line(lines_t *l, char *line);
void del_line(lines_t *l, int i);
void free_lines(lines_t *l);

/* Record lines: fields separated by tabs, with \t \n \\ escapes.
   split_record unescapes a copy of line into f[0..max-1] (missing fields are ""); the copy
   must be freed with free(f[0]). join_record returns a new line. */
void split_record(const char *line, char **f, int max);
char *join_record(char **f, int n);

/* Registry text file: see advapi32.c. */
int reg_find_key(const lines_t *l, const char *key);
int reg_find_value(const lines_t *l, int key, const char *name, int *type, char *data, int size);
int reg_get_string(const char *key, const char *name, char *out, int size);

/* Option lookup in records/options.txt; 1 when found. */
int option_get(int scope, const char *query, const char *name, char *out, int size);

/* Folder of a post office on disk (slashes already turned), as the VB GetPostofficeRoot does. */
void postoffice_root(const char *po, char *out);

/* Record files of the structures a VB wrapper passes ByRef: one record a line in $WEBMAIL_DATA/<file>,
   a table of the fields in structure order (REC_TEXT: a fixed ANSI field, REC_INT: an Integer) and
   of the key fields. A search matches the records whose key fields equal (text case-insensitively)
   every key field the caller filled in; an empty text or an Integer of 0 or -1 matches anything. */
typedef struct { size_t off; int size; } field_t; /* size 0: an Integer */
#define REC_TEXT(t, m) { offsetof(t, m), sizeof ((t *)0)->m }
#define REC_INT(t, m) { offsetof(t, m), 0 }
#define REC_MAXF 16
typedef struct {
    const char *file; /* under $WEBMAIL_DATA */
    const field_t *f;
    int nf, key[5], nkey;
} record_kind_t;

/* Get or FindFirst (next 0), FindNext (next 1: after *last, the record the previous call of the
   same kind found): 1 found, the record filled in. */
int record_find(const record_kind_t *k, int *last, char *r, int next);
/* Add (target NULL): appends r unless a record has its key. Edit: replaces target's record with r,
   which keeps the stored value of a text key field it leaves empty. Remove (r NULL): deletes
   target's record. 1 on success. */
int record_change(const record_kind_t *k, const char *target, char *r);
/* Defines a record library's exports over the structure T kept as K describes: <P>Get,
   <P>FindFirst, <P>FindNext (it goes on after the last record found by this thread's previous
   call), <P>Add, <P>Edit(target, new) and <P>Remove. */
#define RECORD_LIBRARY(P, T, K) \
    static __thread int P##_last = -1; \
    API int P##Get(T *r) { return record_find(&K, &P##_last, (char *)r, 0); } \
    API int P##FindFirst(T *r) { return record_find(&K, &P##_last, (char *)r, 0); } \
    API int P##FindNext(T *r) { return record_find(&K, &P##_last, (char *)r, 1); } \
    API int P##Add(T *r) { return record_change(&K, NULL, (char *)r); } \
    API int P##Edit(T *target, T *r) { return record_change(&K, (char *)target, (char *)r); } \
    API int P##Remove(T *r) { return record_change(&K, (char *)r, NULL); }

/* The access rule record of MEAIPS and MEAISM (IPOPACCESSTYPE, ISMTPACCESSTYPE), every field a key. */
typedef struct {
    int Mode;
    char AddressMask[512];
    int Status;
    char Account[128], Right[64];
} access_rule_t;
extern const field_t access_rule_fields[5];

#endif
