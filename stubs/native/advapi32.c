/* Stand-in for the Windows registry functions of advapi32.dll (Lib "advapi32.dll" and
   Lib "Advapi32" in CylaTia/src/modConfig.vb), over a text file instead of the registry.

   The file is $WEBMAIL_DATA/registry.txt and holds keys of HKEY_LOCAL_MACHINE only:
     [SOFTWARE\Wow6432Node\CylaTia\CylaTia]
     "Mail Root"="/srv/webmail/var/mail"
     "Collaboration Status"=dword:1
   A line "[path]" starts a key (its path under HKLM, without the root name); the lines below it
   up to the next "[" are its values: "name"="text" for REG_SZ (\\ and \" escape a backslash and
   a quote inside the quotes) or "name"=dword:N for REG_DWORD with N in decimal. Key paths and
   value names compare case-insensitively. A key exists when its "[path]" line is there. Blank
   lines are ignored (and dropped when a set, create or delete call rewrites the file).
   A 64-bit process (Mono on x86-64) reads the keys under SOFTWARE\Wow6432Node\CylaTia\..., a
   32-bit one under SOFTWARE\CylaTia\... (modConfig rewrites the path), so the file holds the
   spelling the process reads.

   Handles are small Integers given out by RegOpenKeyExA and RegCreateKeyExA; they name a key
   path, and a later call reads the file again. Results are Win32 error codes: 0 is success,
   2 (ERROR_FILE_NOT_FOUND) a missing key or value, 234 (ERROR_MORE_DATA) a buffer too small. */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "common.h"

#define HKLM ((int)0x80000002)
#define REG_SZ 1
#define REG_EXPAND_SZ 2
#define REG_DWORD 4
#define MAX_HANDLES 256
#define HANDLE_BASE 0x100

static char *handles[MAX_HANDLES];

/* The key path a handle and a subkey name, or NULL for an unknown handle. */
static char *key_path(int hKey, const char *sub)
{
    char path[1024];
    const char *base;

    if (hKey == HKLM) base = "";
    else if (hKey >= HANDLE_BASE && hKey < HANDLE_BASE + MAX_HANDLES && handles[hKey - HANDLE_BASE])
        base = handles[hKey - HANDLE_BASE];
    else return NULL;
    if (!sub || !*sub) snprintf(path, sizeof path, "%s", base);
    else if (!*base) snprintf(path, sizeof path, "%s", sub);
    else snprintf(path, sizeof path, "%s\\%s", base, sub);
    return strdup(path);
}

static int new_handle(char *path, int *phk)
{
    int i;
    for (i = 0; i < MAX_HANDLES; i++)
        if (!handles[i]) {
            handles[i] = path;
            *phk = HANDLE_BASE + i;
            return 0;
        }
    free(path);
    return 8; /* ERROR_NOT_ENOUGH_MEMORY */
}

static void reg_file(char *path)
{
    data_file(path, "registry.txt");
}

API int RegOpenKeyExA(int hKey, const char *lpSubKey, int ulOptions, int samDesired, int *phkResult)
{
    char file[PATH_MAX], *path;
    lines_t l;
    int rc = 2;

    LOCK();
    if ((path = key_path(hKey, lpSubKey))) {
        reg_file(file);
        load_lines(file, &l);
        if (reg_find_key(&l, path) >= 0 || !*path) rc = new_handle(path, phkResult);
        else free(path);
        free_lines(&l);
    }
    UNLOCK();
    return rc;
}

API int RegCloseKey(int hKey)
{
    int rc = 6; /* ERROR_INVALID_HANDLE */

    LOCK();
    if (hKey >= HANDLE_BASE && hKey < HANDLE_BASE + MAX_HANDLES && handles[hKey - HANDLE_BASE]) {
        free(handles[hKey - HANDLE_BASE]);
        handles[hKey - HANDLE_BASE] = NULL;
        rc = 0;
    }
    UNLOCK();
    return rc;
}

/* lpData is NULL (size query), a string buffer or an Integer, as the three VB aliases pass it. */
API int RegQueryValueExA(int hKey, const char *lpValueName, int *lpReserved, int *lpType, void *lpData, int *lpcbData)
{
    char file[PATH_MAX], data[4096], *path;
    lines_t l;
    int k, type, size, rc = 2;

    LOCK();
    if ((path = key_path(hKey, NULL))) {
        reg_file(file);
        load_lines(file, &l);
        if ((k = reg_find_key(&l, path)) >= 0 &&
            reg_find_value(&l, k, lpValueName ? lpValueName : "", &type, data, sizeof data) >= 0) {
            size = type == REG_DWORD ? 4 : (int)strlen(data) + 1;
            if (lpType) *lpType = type;
            rc = 0;
            if (lpData && lpcbData && *lpcbData < size) rc = 234;
            else if (lpData && type == REG_DWORD) *(int *)lpData = atoi(data);
            else if (lpData) memcpy(lpData, data, size);
            if (lpcbData) *lpcbData = size;
        }
        free_lines(&l);
        free(path);
    }
    UNLOCK();
    return rc;
}

API int RegCreateKeyExA(int hKey, const char *lpSubKey, int Reserved, const char *lpClass, int dwOptions,
                        int samDesired, void *lpSecurityAttributes, int *phkResult, int *lpdwDisposition)
{
    char file[PATH_MAX], *path, *line;
    lines_t l;
    int rc = 6;

    LOCK();
    if ((path = key_path(hKey, lpSubKey))) {
        reg_file(file);
        load_lines(file, &l);
        rc = 0;
        if (lpdwDisposition) *lpdwDisposition = 2; /* REG_OPENED_EXISTING_KEY */
        if (reg_find_key(&l, path) < 0) {
            line = malloc(strlen(path) + 3);
            sprintf(line, "[%s]", path);
            add_line(&l, line);
            if (save_lines(file, &l) < 0) rc = 5; /* ERROR_ACCESS_DENIED */
            if (lpdwDisposition) *lpdwDisposition = 1; /* REG_CREATED_NEW_KEY */
        }
        free_lines(&l);
        if (rc == 0) rc = new_handle(path, phkResult);
        else free(path);
    }
    UNLOCK();
    return rc;
}

/* Appends s in quotes with \\ and \" escapes. */
static void put_quoted(char *w, const char *s)
{
    w += strlen(w);
    *w++ = '"';
    for (; *s; s++) {
        if (*s == '"' || *s == '\\') *w++ = '\\';
        *w++ = *s;
    }
    *w++ = '"';
    *w = 0;
}

/* lpData is a string (REG_SZ, REG_EXPAND_SZ) or an Integer (REG_DWORD). The string is taken up to
   its terminator: VB passes its length in characters, which is not its length in bytes. */
API int RegSetValueExA(int hKey, const char *lpValueName, int Reserved, int dwType, void *lpData, int cbData)
{
    char file[PATH_MAX], data[4096], *path, *line;
    const char *name = lpValueName ? lpValueName : "", *text = dwType == REG_DWORD || !lpData ? "" : lpData;
    lines_t l;
    int k, i, type, rc = 6;

    LOCK();
    if ((path = key_path(hKey, NULL))) {
        reg_file(file);
        load_lines(file, &l);
        rc = 2;
        if ((k = reg_find_key(&l, path)) >= 0) {
            line = malloc(2 * strlen(name) + 2 * strlen(text) + 32);
            line[0] = 0;
            put_quoted(line, name);
            if (dwType == REG_DWORD) sprintf(line + strlen(line), "=dword:%d", *(const int *)lpData);
            else {
                strcat(line, "=");
                put_quoted(line, text);
            }
            if ((i = reg_find_value(&l, k, name, &type, data, sizeof data)) >= 0) {
                free(l.line[i]);
                l.line[i] = line;
            } else {
                for (i = k + 1; i < l.n && l.line[i][0] != '['; i++) ; /* after the key's last value */
                add_line(&l, NULL);
                memmove(l.line + i + 1, l.line + i, (l.n - 1 - i) * sizeof(char *));
                l.line[i] = line;
            }
            rc = save_lines(file, &l) < 0 ? 5 : 0;
        }
        free_lines(&l);
        free(path);
    }
    UNLOCK();
    if (dwType != REG_DWORD) vb_string_done(lpData);
    return rc;
}

API int RegDeleteValueA(int hKey, const char *lpValueName)
{
    char file[PATH_MAX], data[4096], *path;
    lines_t l;
    int k, i, type, rc = 6;

    LOCK();
    if ((path = key_path(hKey, NULL))) {
        reg_file(file);
        load_lines(file, &l);
        rc = 2;
        if ((k = reg_find_key(&l, path)) >= 0 &&
            (i = reg_find_value(&l, k, lpValueName ? lpValueName : "", &type, data, sizeof data)) >= 0) {
            del_line(&l, i);
            rc = save_lines(file, &l) < 0 ? 5 : 0;
        }
        free_lines(&l);
        free(path);
    }
    UNLOCK();
    return rc;
}

/* Removes the key and its values (its subkeys are separate sections and stay). */
API int RegDeleteKeyA(int hKey, const char *lpSubKey)
{
    char file[PATH_MAX], *path;
    lines_t l;
    int k, rc = 6;

    LOCK();
    if ((path = key_path(hKey, lpSubKey))) {
        reg_file(file);
        load_lines(file, &l);
        rc = 2;
        if ((k = reg_find_key(&l, path)) >= 0) {
            do del_line(&l, k); while (k < l.n && l.line[k][0] != '[');
            rc = save_lines(file, &l) < 0 ? 5 : 0;
        }
        free_lines(&l);
        free(path);
    }
    UNLOCK();
    return rc;
}
