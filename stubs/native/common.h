/* Shared helpers of the C stand-ins for the mail server's admin DLLs and the Windows DLLs:
   data folder paths, the tab-separated record files, the registry text file and the
   post office root. Compiled into every library; only the API functions are exported. */
#ifndef COMMON_H
#define COMMON_H

#include <pthread.h>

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

#endif

/* Record files of a native record type described field by field (MEAISV, MEAIPS, MEAISM): one
   record a line in $WEBMAIL_DATA/records/<file>, its fields in the type's order as above,
   integers in decimal. A field is a string of size bytes at offset, or an int when size is 0. */
#include <stddef.h>
typedef struct { int offset, size; } rec_field_t;
typedef struct { const char *file; const rec_field_t *field; int n; } rec_type_t;
#define REC_STR(type, m) { offsetof(type, m), sizeof ((type *)0)->m }
#define REC_INT(type, m) { offsetof(type, m), 0 }
/* The index of the first record at or after from that equals every field filled in in r
   (strings case-insensitively; "" and 0 match anything), r then holding it; -1 when none. */
int rec_find(const rec_type_t *t, void *r, int from);
/* Replaces the first record matching target with r (r NULL: removes it; target NULL: appends
   r): 1, 0 when no record matches, -1 when the file cannot be written. */
int rec_change(const rec_type_t *t, const void *target, const void *r);
/* Defines a record library's exports over the record type T kept as R describes: <P>Get,
   <P>FindFirst, <P>FindNext (1 found, 0 no more; it goes on after the last record found by this
   thread's previous FindFirst or FindNext), <P>Add, <P>Edit(target, new), <P>Remove, and
   SetCurrentHost (1: everything is on this machine). */
#define REC_LIBRARY(P, T, R) \
    static __thread int P##_last = -1; \
    API int P##Get(T *r) { return rec_find(&R, r, 0) >= 0; } \
    API int P##FindFirst(T *r) { return (P##_last = rec_find(&R, r, 0)) >= 0; } \
    API int P##FindNext(T *r) { return P##_last >= 0 && (P##_last = rec_find(&R, r, P##_last + 1)) >= 0; } \
    API int P##Add(T *r) { return rec_change(&R, NULL, r); } \
    API int P##Edit(T *target, T *r) { return rec_change(&R, target, r); } \
    API int P##Remove(T *r) { return rec_change(&R, r, NULL); } \
    API int SetCurrentHost(const char *CurrentHost) { return 1; }
