/* Shared helpers of the C stand-ins (see common.h). Not a stand-in for any DLL itself. */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "common.h"

pthread_mutex_t lib_lock = PTHREAD_MUTEX_INITIALIZER;

void data_file(char *out, const char *name)
{
    const char *d = getenv("WEBMAIL_DATA");
    snprintf(out, PATH_MAX, "%s/%s", d ? d : ".", name);
}

void fix_slashes(char *s)
{
    for (; *s; s++)
        if (*s == '\\') *s = '/';
}

static int utf8_len(unsigned char c)
{
    return c < 0x80 ? 1 : c < 0xE0 ? 2 : c < 0xF0 ? 3 : 4;
}

/* Where the text does not fit, it is cut before a whole UTF-8 character (Mono's ANSI is UTF-8,
   and it throws on a partial character when it reads the field back). */
void set_field(char *dst, int size, const char *src)
{
    int j = size - 2;

    if (snprintf(dst, size, "%s", src ? src : "") < size) return;
    while (j > 0 && ((unsigned char)dst[j] & 0xC0) == 0x80) j--;
    if (j >= 0 && j + utf8_len((unsigned char)dst[j]) > size - 1) dst[j] = 0;
}

void vb_string_done(char *s)
{
    int n = 0, k = 0, i, len;

    if (!s) return;
    for (i = 0; s[i]; i += len) {                  /* n: UTF-16 units of the text */
        len = utf8_len((unsigned char)s[i]);
        n += len == 4 ? 2 : 1;
    }
    for (i = 0; s[i]; i += len) {                  /* k: last character boundary at or before n */
        len = utf8_len((unsigned char)s[i]);
        if (i + len > n) break;
        k = i + len;
    }
    if (k < n) memset(s + k, 0, n + 1 - k); /* + 1: a CString's Chr(0) also counts */
}

int load_lines(const char *path, lines_t *l)
{
    FILE *fp = fopen(path, "r");
    char *buf = NULL;
    size_t cap = 0;
    ssize_t len;

    l->line = NULL;
    l->n = 0;
    if (!fp) return -1;
    while ((len = getline(&buf, &cap, fp)) >= 0) {
        while (len > 0 && (buf[len - 1] == '\n' || buf[len - 1] == '\r')) buf[--len] = 0;
        if (len > 0) add_line(l, strdup(buf));
    }
    free(buf);
    fclose(fp);
    return 0;
}

int save_lines(const char *path, const lines_t *l)
{
    char tmp[PATH_MAX + 8];
    FILE *fp;
    int i;

    snprintf(tmp, sizeof tmp, "%s.new", path);
    if (!(fp = fopen(tmp, "w"))) return -1;
    for (i = 0; i < l->n; i++) fprintf(fp, "%s\n", l->line[i]);
    if (fclose(fp) != 0) return -1;
    return rename(tmp, path);
}

void add_line(lines_t *l, char *line)
{
    l->line = realloc(l->line, (l->n + 1) * sizeof(char *));
    l->line[l->n++] = line;
}

void del_line(lines_t *l, int i)
{
    free(l->line[i]);
    memmove(l->line + i, l->line + i + 1, (l->n - i - 1) * sizeof(char *));
    l->n--;
}

void free_lines(lines_t *l)
{
    int i;
    for (i = 0; i < l->n; i++) free(l->line[i]);
    free(l->line);
    l->line = NULL;
    l->n = 0;
}

void split_record(const char *line, char **f, int max)
{
    char *p = strdup(line), *w = p;
    int n = 0;

    f[n++] = w;
    for (; *p; p++) {
        if (*p == '\t') {
            *w++ = 0;
            if (n < max) f[n++] = w;
        } else if (*p == '\\' && p[1]) {
            p++;
            *w++ = *p == 't' ? '\t' : *p == 'n' ? '\n' : *p;
        } else {
            *w++ = *p;
        }
    }
    *w = 0;
    while (n < max) f[n++] = w; /* missing fields point at the final "" */
}

char *join_record(char **f, int n)
{
    size_t len = 1;
    int i;
    char *out, *w;
    const char *s;

    for (i = 0; i < n; i++) len += 2 * strlen(f[i]) + 1;
    w = out = malloc(len);
    for (i = 0; i < n; i++) {
        if (i) *w++ = '\t';
        for (s = f[i]; *s; s++) {
            if (*s == '\t') { *w++ = '\\'; *w++ = 't'; }
            else if (*s == '\n') { *w++ = '\\'; *w++ = 'n'; }
            else if (*s == '\\') { *w++ = '\\'; *w++ = '\\'; }
            else *w++ = *s;
        }
    }
    *w = 0;
    return out;
}

int reg_find_key(const lines_t *l, const char *key)
{
    int i;
    size_t n = strlen(key);

    for (i = 0; i < l->n; i++)
        if (l->line[i][0] == '[' && strncasecmp(l->line[i] + 1, key, n) == 0 &&
            strcmp(l->line[i] + 1 + n, "]") == 0)
            return i;
    return -1;
}

/* Reads a quoted string with \\ and \" escapes starting at *p (on the opening quote). */
static int read_quoted(const char **p, char *out, int size)
{
    const char *s = *p + 1;
    int n = 0;

    while (*s && *s != '"') {
        if (*s == '\\' && s[1]) s++;
        if (n < size - 1) out[n++] = *s;
        s++;
    }
    out[n] = 0;
    if (*s != '"') return -1;
    *p = s + 1;
    return 0;
}

int reg_find_value(const lines_t *l, int key, const char *name, int *type, char *data, int size)
{
    char vname[1024];
    const char *p;
    int i;

    for (i = key + 1; i < l->n && l->line[i][0] != '['; i++) {
        p = l->line[i];
        if (*p != '"' || read_quoted(&p, vname, sizeof vname) < 0 || *p++ != '=') continue;
        if (strcasecmp(vname, name) != 0) continue;
        if (strncmp(p, "dword:", 6) == 0) {
            *type = 4; /* REG_DWORD */
            snprintf(data, size, "%ld", strtol(p + 6, NULL, 10));
        } else if (*p == '"') {
            *type = 1; /* REG_SZ */
            read_quoted(&p, data, size);
        } else {
            continue;
        }
        return i;
    }
    return -1;
}

int reg_get_string(const char *key, const char *name, char *out, int size)
{
    char path[PATH_MAX];
    lines_t l;
    int k, type, found = 0;

    data_file(path, "registry.txt");
    if (load_lines(path, &l) < 0) return 0;
    if ((k = reg_find_key(&l, key)) >= 0 && reg_find_value(&l, k, name, &type, out, size) >= 0)
        found = 1;
    free_lines(&l);
    return found;
}

int option_get(int scope, const char *query, const char *name, char *out, int size)
{
    char path[PATH_MAX], *f[4];
    lines_t l;
    int i, found = 0;

    data_file(path, "records/options.txt");
    if (load_lines(path, &l) < 0) return 0;
    for (i = 0; i < l.n && !found; i++) {
        split_record(l.line[i], f, 4);
        if (atoi(f[0]) == scope && strcasecmp(f[1], query) == 0 && strcasecmp(f[2], name) == 0) {
            set_field(out, size, f[3]);
            found = 1;
        }
        free(f[0]);
    }
    free_lines(&l);
    return found;
}

/* The product's key, as a 64-bit process reads it and as a 32-bit one does. */
static const char *product_keys[] = { "SOFTWARE\\Wow6432Node\\CylaTia\\CylaTia", "SOFTWARE\\CylaTia\\CylaTia" };

static int product_string(const char *sub, const char *name, char *out, int size)
{
    char key[512];
    int i;

    for (i = 0; i < 2; i++) {
        snprintf(key, sizeof key, "%s%s", product_keys[i], sub);
        if (reg_get_string(key, name, out, size) && *out) return 1;
    }
    return 0;
}

void postoffice_root(const char *po, char *out)
{
    char root[PATH_MAX] = "", allow[32] = "";

    if (product_string("\\Services\\WEBMAIL\\Options", "Allow Custom Postoffice Paths", allow, sizeof allow) &&
        atoi(allow) == 1 && option_get(1, po, "PostOfficeRoot", out, PATH_MAX) && *out) {
        fix_slashes(out);
        return;
    }
    if (!product_string("", "Mail Root", root, sizeof root) &&
        product_string("", "Data Directory", root, sizeof root - 16))
        strcat(root, "/POSTOFFICES");
    snprintf(out, PATH_MAX, "%s/%s", root, po);
    fix_slashes(out);
}

const field_t access_rule_fields[5] = {
    REC_INT(access_rule_t, Mode), REC_TEXT(access_rule_t, AddressMask), REC_INT(access_rule_t, Status),
    REC_TEXT(access_rule_t, Account), REC_TEXT(access_rule_t, Right) };

static void record_from_fields(const record_kind_t *k, char **f, char *r)
{
    int i;
    for (i = 0; i < k->nf; i++)
        if (k->f[i].size) set_field(r + k->f[i].off, k->f[i].size, f[i]);
        else *(int *)(r + k->f[i].off) = atoi(f[i]);
}

static char *record_line(const record_kind_t *k, const char *r)
{
    char n[REC_MAXF][16], *f[REC_MAXF];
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
static int record_index(const record_kind_t *k, const lines_t *l, const char *key, int from, char *out)
{
    const field_t *kf;
    char *f[REC_MAXF];
    int i, j, v, hit;

    for (i = from; i < l->n; i++) {
        split_record(l->line[i], f, k->nf);
        for (hit = 1, j = 0; j < k->nkey && hit; j++) {
            kf = &k->f[k->key[j]];
            if (kf->size) hit = !key[kf->off] || strcasecmp(key + kf->off, f[k->key[j]]) == 0;
            else hit = (v = *(const int *)(key + kf->off)) == 0 || v == -1 || v == atoi(f[k->key[j]]);
        }
        if (hit && out) record_from_fields(k, f, out);
        free(f[0]);
        if (hit) return i;
    }
    return -1;
}

int record_find(const record_kind_t *k, int *last, char *r, int next)
{
    char path[PATH_MAX];
    lines_t l;
    int i;

    LOCK();
    data_file(path, k->file);
    load_lines(path, &l);
    i = record_index(k, &l, r, next ? *last + 1 : 0, r);
    *last = i >= 0 ? i : l.n;
    free_lines(&l);
    UNLOCK();
    return i >= 0;
}

int record_change(const record_kind_t *k, const char *target, char *r)
{
    const field_t *kf;
    char path[PATH_MAX], *f[REC_MAXF];
    lines_t l;
    int i, j, rc = 0;

    LOCK();
    data_file(path, k->file);
    load_lines(path, &l);
    i = record_index(k, &l, target ? target : r, 0, NULL);
    if (!target && i < 0) {
        add_line(&l, record_line(k, r));
        rc = 1;
    } else if (target && i >= 0 && r) {
        split_record(l.line[i], f, k->nf);
        for (j = 0; j < k->nkey; j++) {
            kf = &k->f[k->key[j]];
            if (kf->size && !r[kf->off]) set_field(r + kf->off, kf->size, f[k->key[j]]);
        }
        free(f[0]);
        free(l.line[i]);
        l.line[i] = record_line(k, r);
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
