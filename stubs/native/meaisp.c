/* Stand-in for MEAISP.DLL, the mail server's store library (CylaTia/src/modStore.vb,
   WMFolders.vb, MailFolders.vb, Folders/MailFolder.vb). It works on the mail store on disk:
     <post office root>/MAILROOT/<mailbox>/<folder>/...   a relative path "\PUBLIC\x" is
     <post office root>/PUBROOT/x
   where the post office root is the "Mail Root" registry value (or "Data Directory" +
   "/POSTOFFICES") plus the post office name, or the post office's "PostOfficeRoot" option when
   "Allow Custom Postoffice Paths" is 1 (as modConfig.GetPostofficeRoot). Messages are the files
   <GUID>.MAI of a folder (names starting with "_" are temporary copies); a message is seen when
   its header has "X-Read: 1". Paths may use "\": they are turned into "/".

   SetCurrentHost           1: everything is on this machine.
   GetCachedStatus          counts of a mailbox folder: NumMessages and NumSeen (others 0).
   ScanFolders              rebuilds a folder's index: writes <folder>/_INDEX.XML (one element a
                            message) and removes <folder>/_CHANGE.DTY; without ReScan only when
                            the folder is dirty (no index, or the marker is there). ClearRecent
                            changes nothing: the store keeps no recent flags.
   FolderFindFirst/Next     subfolders of ParentFolderPath (a full path) in name order, with the
                            bytes of their files in FolderSize; FindNext returns the one after
                            FolderName.
   FolderAdd/Get/Edit/Remove the folder ParentFolderPath\FolderName (a full path): create it (and
                            missing parents), find it with its size, move it to the target's
                            path, delete it and all it holds.
   StoreFolderAdd           creates RelativeFolderPath\FolderName (and missing parents).
   StoreFolderEdit          renames (moves) the source folder to the target path.
   StoreFolderRemove        deletes the folder and all it holds.
   Each returns 1 on success, 0 otherwise. The structures are ANSI: MailFolder.vb declares its
   functions Auto, but ISTOREFOLDERTYPE is an ansi structure, so its fixed strings come as
   one-byte (UTF-8 under Mono) text like those of the plain Declares. */
#define _GNU_SOURCE
#include <dirent.h>
#include <ftw.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>
#include "common.h"

typedef struct {
    int SystemFlag, NumDeleted, NumDraft, NumAnswered, NumFlagged, FirstUnSeen,
        NumMessages, NumSeen, NumNew, NumRecentMessages, NumNewMessages, LastUID;
} IFOLDERSTATUSTYPE;

typedef struct {
    char ParentFolderPath[1024], FolderName[512];
    int FolderSize;
} IFOLDERTYPE;

typedef struct {
    char Mailbox[512], Postoffice[512], RelativeFolderPath[1024], FolderName[512];
    int FolderSize, TotalUnReadMessages, TotalNewMessages, TotalMessages;
} ISTOREFOLDERTYPE;

/* The folder rel (and name, when not empty) of a mailbox; 0 when rel names no folder.
   A NULL string (VB's Nothing) is "". */
static int store_path(const char *po, const char *mailbox, const char *rel, const char *name, char *out)
{
    char root[PATH_MAX], r[PATH_MAX];
    const char *p;

    if (!po) po = "";
    if (!mailbox) mailbox = "";
    if (!rel) rel = "";
    postoffice_root(po, root);
    snprintf(r, sizeof r, "%s%s%s", rel, *name ? "/" : "", name);
    fix_slashes(r);
    for (p = r; *p == '/'; p++) ;
    if (strncasecmp(p, "PUBLIC", 6) == 0 && (p[6] == '/' || !p[6]))
        snprintf(out, PATH_MAX, "%s/PUBROOT/%s", root, p + 6 + (p[6] == '/'));
    else
        snprintf(out, PATH_MAX, "%s/MAILROOT/%s/%s", root, mailbox, p);
    return *p != 0;
}

static int is_message(const char *name)
{
    size_t n = strlen(name);
    return name[0] != '_' && n > 4 && strcasecmp(name + n - 4, ".MAI") == 0;
}

/* 1 when the message header has "X-Read: 1". */
static int is_seen(const char *file)
{
    char line[1024], *v;
    FILE *fp = fopen(file, "r");
    int seen = 0;

    if (!fp) return 0;
    while (fgets(line, sizeof line, fp) && line[0] != '\r' && line[0] != '\n') {
        if (strncasecmp(line, "X-Read:", 7) == 0) {
            for (v = line + 7; *v == ' ' || *v == '\t'; v++) ;
            seen = v[0] == '1' && (v[1] == '\r' || v[1] == '\n' || !v[1]);
            break;
        }
    }
    fclose(fp);
    return seen;
}

API int SetCurrentHost(const char *CurrentHost)
{
    return 1;
}

API int GetCachedStatus(char *Postoffice, char *Mailbox, char *Folder, IFOLDERSTATUSTYPE *st)
{
    char dir[PATH_MAX], file[PATH_MAX * 2];
    struct dirent *e;
    DIR *d;

    memset(st, 0, sizeof *st);
    store_path(Postoffice, Mailbox, Folder, "", dir);
    vb_string_done(Postoffice);
    vb_string_done(Mailbox);
    vb_string_done(Folder);
    if (!(d = opendir(dir))) return 0;
    while ((e = readdir(d))) {
        if (!is_message(e->d_name)) continue;
        snprintf(file, sizeof file, "%s/%s", dir, e->d_name);
        st->NumMessages++;
        st->NumSeen += is_seen(file);
    }
    closedir(d);
    return 1;
}

API int ScanFolders(char *FolderPath, int ReScan, int ClearRecent)
{
    char dir[PATH_MAX], index[PATH_MAX + 16], marker[PATH_MAX + 16], tmp[PATH_MAX + 32], file[PATH_MAX * 2];
    struct dirent *e;
    struct stat sb;
    DIR *d;
    FILE *fp;

    snprintf(dir, sizeof dir, "%s", FolderPath ? FolderPath : "");
    vb_string_done(FolderPath);
    fix_slashes(dir);
    snprintf(index, sizeof index, "%s/_INDEX.XML", dir);
    snprintf(marker, sizeof marker, "%s/_CHANGE.DTY", dir);
    if (!(d = opendir(dir))) return 0;
    if (!ReScan && stat(index, &sb) == 0 && stat(marker, &sb) != 0) {
        closedir(d);
        return 1;
    }
    snprintf(tmp, sizeof tmp, "%s/_INDEX.XML.new", dir);
    if (!(fp = fopen(tmp, "w"))) {
        closedir(d);
        return 0;
    }
    fprintf(fp, "<?xml version=\"1.0\"?>\n<Index>\n");
    while ((e = readdir(d))) {
        if (!is_message(e->d_name)) continue;
        snprintf(file, sizeof file, "%s/%s", dir, e->d_name);
        if (stat(file, &sb) != 0) continue;
        fprintf(fp, "  <Message ID=\"%s\" Size=\"%lld\" Time=\"%lld\" Read=\"%d\"/>\n",
                e->d_name, (long long)sb.st_size, (long long)sb.st_mtime, is_seen(file));
    }
    fprintf(fp, "</Index>\n");
    closedir(d);
    if (fclose(fp) != 0 || rename(tmp, index) != 0) return 0;
    unlink(marker);
    return 1;
}

/* The bytes of the files in a folder (not its subfolders). */
static int folder_size(const char *dir)
{
    char file[PATH_MAX * 2];
    struct dirent *e;
    struct stat sb;
    DIR *d;
    long long size = 0;

    if ((d = opendir(dir))) {
        while ((e = readdir(d))) {
            snprintf(file, sizeof file, "%s/%s", dir, e->d_name);
            if (stat(file, &sb) == 0 && S_ISREG(sb.st_mode)) size += sb.st_size;
        }
        closedir(d);
    }
    return size > 0x7fffffff ? 0x7fffffff : (int)size;
}

/* The subfolder of parent that comes first in name order after `after` ("" = the first one). */
static int next_subfolder(IFOLDERTYPE *f, const char *after)
{
    char dir[PATH_MAX], best[512] = "", sub[PATH_MAX * 2];
    struct dirent *e;
    struct stat sb;
    DIR *d;

    snprintf(dir, sizeof dir, "%s", f->ParentFolderPath);
    fix_slashes(dir);
    if (!(d = opendir(dir))) return 0;
    while ((e = readdir(d))) {
        if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
        snprintf(sub, sizeof sub, "%s/%s", dir, e->d_name);
        if (stat(sub, &sb) != 0 || !S_ISDIR(sb.st_mode)) continue;
        if (strcmp(e->d_name, after) > 0 && (!*best || strcmp(e->d_name, best) < 0))
            set_field(best, sizeof best, e->d_name);
    }
    closedir(d);
    if (!*best) return 0;
    snprintf(sub, sizeof sub, "%s/%s", dir, best);
    set_field(f->FolderName, sizeof f->FolderName, best);
    f->FolderSize = folder_size(sub);
    return 1;
}

API int FolderFindFirst(IFOLDERTYPE *lpList)
{
    return next_subfolder(lpList, "");
}

API int FolderFindNext(IFOLDERTYPE *lpList)
{
    char after[512];
    set_field(after, sizeof after, lpList->FolderName);
    return next_subfolder(lpList, after);
}

/* mkdir -p of path's parents (not path itself). */
static void make_parents(const char *path)
{
    char p[PATH_MAX], *s;

    snprintf(p, sizeof p, "%s", path);
    for (s = p + 1; (s = strchr(s, '/')); s++) {
        *s = 0;
        mkdir(p, 0777);
        *s = '/';
    }
}

API int StoreFolderAdd(ISTOREFOLDERTYPE *f)
{
    char path[PATH_MAX];

    if (!*f->FolderName) return 0;
    store_path(f->Postoffice, f->Mailbox, f->RelativeFolderPath, f->FolderName, path);
    make_parents(path);
    return mkdir(path, 0777) == 0;
}

API int StoreFolderEdit(ISTOREFOLDERTYPE *lpSourceFolder, ISTOREFOLDERTYPE *lpTargetFolder)
{
    char from[PATH_MAX], to[PATH_MAX];
    struct stat sb;

    if (!store_path(lpSourceFolder->Postoffice, lpSourceFolder->Mailbox, lpSourceFolder->RelativeFolderPath,
                    lpSourceFolder->FolderName, from) ||
        !store_path(lpTargetFolder->Postoffice, lpTargetFolder->Mailbox, lpTargetFolder->RelativeFolderPath,
                    lpTargetFolder->FolderName, to))
        return 0;
    if (stat(from, &sb) != 0 || !S_ISDIR(sb.st_mode) || lstat(to, &sb) == 0) return 0;
    return rename(from, to) == 0;
}

static int remove_entry(const char *path, const struct stat *sb, int flag, struct FTW *ftw)
{
    return remove(path);
}

/* ParentFolderPath/FolderName of a folder record (a full path); 0 when FolderName is empty. */
static int folder_path(const IFOLDERTYPE *f, char *out)
{
    snprintf(out, PATH_MAX, "%s/%s", f->ParentFolderPath, f->FolderName);
    fix_slashes(out);
    return *f->FolderName != 0;
}

API int FolderAdd(IFOLDERTYPE *lpFolder)
{
    char path[PATH_MAX];

    if (!folder_path(lpFolder, path)) return 0;
    make_parents(path);
    return mkdir(path, 0777) == 0;
}

API int FolderGet(IFOLDERTYPE *lpFolder)
{
    char path[PATH_MAX];
    struct stat sb;

    if (!folder_path(lpFolder, path) || stat(path, &sb) != 0 || !S_ISDIR(sb.st_mode)) return 0;
    lpFolder->FolderSize = folder_size(path);
    return 1;
}

API int FolderEdit(IFOLDERTYPE *lpSourceFolder, IFOLDERTYPE *lpTargetFolder)
{
    char from[PATH_MAX], to[PATH_MAX];
    struct stat sb;

    if (!folder_path(lpSourceFolder, from) || !folder_path(lpTargetFolder, to) ||
        stat(from, &sb) != 0 || !S_ISDIR(sb.st_mode) || lstat(to, &sb) == 0)
        return 0;
    make_parents(to);
    return rename(from, to) == 0;
}

API int FolderRemove(IFOLDERTYPE *lpFolder)
{
    char path[PATH_MAX];
    struct stat sb;

    if (!folder_path(lpFolder, path) || stat(path, &sb) != 0 || !S_ISDIR(sb.st_mode)) return 0;
    return nftw(path, remove_entry, 16, FTW_DEPTH | FTW_PHYS) == 0;
}

API int StoreFolderRemove(ISTOREFOLDERTYPE *f)
{
    char path[PATH_MAX];
    struct stat sb;

    if (!store_path(f->Postoffice, f->Mailbox, f->RelativeFolderPath, f->FolderName, path) ||
        stat(path, &sb) != 0 || !S_ISDIR(sb.st_mode))
        return 0;
    return nftw(path, remove_entry, 16, FTW_DEPTH | FTW_PHYS) == 0;
}

/* ScanContacts: the contacts index of a folder of vCards (CylaTia/src/MailboxContact/contacts.vb
   reads it). Writes <folder>/_index.xml, one ELEMENT a <name>.VCF file, with the card's fields
   under the names contacts.vb reads:
     <BASEELEMENT><ELEMENT ID="x.VCF"><FN/><EMAIL_PREF_INTERNET/><LASTNAME/><FIRSTNAME/>
     <MIDDLENAME/><TITLE/><NICKNAME/><TEL_WORK_VOICE/><TEL_HOME_VOICE/><TEL_CELL_VOICE/><ORG/>
     <DEPARTMENT/></ELEMENT>...</BASEELEMENT>
   and removes <folder>/_CHANGE.DTY. The index is rebuilt on every call, ReScan or not: a card
   deleted without marking the folder (Contact.DeleteContact) must not stay listed. 1 on success. */

enum { C_FN, C_EMAIL, C_LAST, C_FIRST, C_MIDDLE, C_TITLE, C_NICK, C_TELW, C_TELH, C_TELM, C_ORG, C_DEPT, C_N };
static const char *contact_tags[C_N] = { "FN", "EMAIL_PREF_INTERNET", "LASTNAME", "FIRSTNAME", "MIDDLENAME",
    "TITLE", "NICKNAME", "TEL_WORK_VOICE", "TEL_HOME_VOICE", "TEL_CELL_VOICE", "ORG", "DEPARTMENT" };

/* Item n (from 0) of a ";" list into out. */
static void list_item(const char *s, int n, char *out, int size)
{
    const char *e;

    for (; n > 0 && s; n--) if ((s = strchr(s, ';'))) s++;
    if (!s) s = "";
    e = strchr(s, ';');
    snprintf(out, size, "%.*s", e ? (int)(e - s) : (int)strlen(s), s);
}

/* The fields of a vCard as Contact.GetContact reads them. */
static void read_vcard(const char *file, char v[C_N][512])
{
    char line[2048], *val;
    FILE *fp = fopen(file, "r");
    size_t n;

    memset(v, 0, C_N * 512);
    if (!fp) return;
    while (fgets(line, sizeof line, fp)) {
        n = strlen(line);
        while (n > 0 && (line[n - 1] == '\n' || line[n - 1] == '\r')) line[--n] = 0;
        if (strcasestr(line, "END:VCARD")) break;
        if (!(val = strchr(line, ':'))) continue;
        *val++ = 0;
        if (!strcasecmp(line, "FN")) set_field(v[C_FN], 512, val);
        else if (!strcasecmp(line, "EMAIL;PREF;INTERNET")) list_item(val, 0, v[C_EMAIL], 512);
        else if (!strcasecmp(line, "NICKNAME")) set_field(v[C_NICK], 512, val);
        else if (!strcasecmp(line, "TEL;WORK;VOICE")) set_field(v[C_TELW], 512, val);
        else if (!strcasecmp(line, "TEL;HOME;VOICE")) set_field(v[C_TELH], 512, val);
        else if (!strcasecmp(line, "TEL;CELL;VOICE")) set_field(v[C_TELM], 512, val);
        else if (!strcasecmp(line, "N")) {
            list_item(val, 0, v[C_LAST], 512);
            list_item(val, 1, v[C_FIRST], 512);
            list_item(val, 2, v[C_MIDDLE], 512);
            list_item(val, 3, v[C_TITLE], 512);
        } else if (!strcasecmp(line, "ORG")) {
            list_item(val, 0, v[C_ORG], 512);
            list_item(val, 1, v[C_DEPT], 512);
        }
    }
    fclose(fp);
}

static void xml_text(FILE *fp, const char *s)
{
    for (; *s; s++) {
        if (*s == '&') fputs("&amp;", fp);
        else if (*s == '<') fputs("&lt;", fp);
        else if (*s == '>') fputs("&gt;", fp);
        else if (*s == '"') fputs("&quot;", fp);
        else fputc(*s, fp);
    }
}

API int ScanContacts(char *FolderPath, int ReScan)
{
    char dir[PATH_MAX], tmp[PATH_MAX + 32], file[PATH_MAX * 2], v[C_N][512];
    struct dirent *e;
    DIR *d;
    FILE *fp;
    size_t n;
    int i;

    snprintf(dir, sizeof dir, "%s", FolderPath ? FolderPath : "");
    vb_string_done(FolderPath);
    fix_slashes(dir);
    if (!(d = opendir(dir))) return 0;
    snprintf(tmp, sizeof tmp, "%s/_index.xml.new", dir);
    if (!(fp = fopen(tmp, "w"))) {
        closedir(d);
        return 0;
    }
    fprintf(fp, "<?xml version=\"1.0\"?>\n<BASEELEMENT>\n");
    while ((e = readdir(d))) {
        n = strlen(e->d_name);
        if (n < 5 || strcasecmp(e->d_name + n - 4, ".VCF") != 0) continue;
        snprintf(file, sizeof file, "%s/%s", dir, e->d_name);
        read_vcard(file, v);
        fputs("  <ELEMENT ID=\"", fp);
        xml_text(fp, e->d_name);
        fputs("\">", fp);
        for (i = 0; i < C_N; i++) {
            fprintf(fp, "<%s>", contact_tags[i]);
            xml_text(fp, v[i]);
            fprintf(fp, "</%s>", contact_tags[i]);
        }
        fputs("</ELEMENT>\n", fp);
    }
    fprintf(fp, "</BASEELEMENT>\n");
    closedir(d);
    snprintf(file, sizeof file, "%s/_index.xml", dir);
    if (fclose(fp) != 0 || rename(tmp, file) != 0) return 0;
    snprintf(file, sizeof file, "%s/_CHANGE.DTY", dir);
    unlink(file);
    return 1;
}
