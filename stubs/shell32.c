/*
 * Stand-in for the Windows shell's SHFileOperationA (shell32.dll), which is not to be had off
 * Windows. Built into libshell32.so beside CalvaNia.dll, where Mono finds it for
 * Lib "shell32.dll". It recycles (into the freedesktop trash), deletes, moves and copies the
 * paths that ClFileEdit hands over, without dialogs: there is no user to confirm or abort.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define FO_MOVE 0x1
#define FO_COPY 0x2
#define FO_DELETE 0x3
#define FOF_MULTIDESTFILES 0x1
#define FOF_RENAMEONCOLLISION 0x8
#define FOF_ALLOWUNDO 0x40

/* Laid out as ClFileEdit's SHFILEOPSTRUCT marshals. */
typedef struct {
    void *hwnd;
    int32_t wFunc;
    const char *pFrom;
    const char *pTo;
    int16_t fFlags;
    int32_t fAborted;
    void *hNameMaps;
    const char *sProgress;
} SHFILEOPSTRUCT;

/* The next entry of a NUL-separated list that ends in an empty entry, or NULL at its end. */
static const char *next_entry(const char *p) {
    if (p == NULL || *p == '\0') return NULL;
    p += strlen(p) + 1;
    return *p == '\0' ? NULL : p;
}

static const char *base_name(const char *path) {
    const char *slash = strrchr(path, '/');
    return slash ? slash + 1 : path;
}

static void join(char *out, size_t size, const char *folder, const char *name) {
    size_t len = strlen(folder);
    snprintf(out, size, "%s%s%s", folder, (len && folder[len - 1] == '/') ? "" : "/", name);
}

static int make_dirs(const char *path) {
    char buf[4096];
    snprintf(buf, sizeof buf, "%s", path);
    for (char *p = buf + 1; *p; p++) {
        if (*p != '/') continue;
        *p = '\0';
        mkdir(buf, 0777);
        *p = '/';
    }
    return (mkdir(buf, 0777) == 0 || errno == EEXIST) ? 0 : errno;
}

static int remove_tree(const char *path) {
    struct stat st;
    if (lstat(path, &st) != 0) return errno;
    if (S_ISDIR(st.st_mode)) {
        DIR *dir = opendir(path);
        struct dirent *e;
        char child[4096];
        if (dir == NULL) return errno;
        while ((e = readdir(dir)) != NULL) {
            if (strcmp(e->d_name, ".") == 0 || strcmp(e->d_name, "..") == 0) continue;
            join(child, sizeof child, path, e->d_name);
            int rc = remove_tree(child);
            if (rc) { closedir(dir); return rc; }
        }
        closedir(dir);
        return rmdir(path) == 0 ? 0 : errno;
    }
    return unlink(path) == 0 ? 0 : errno;
}

/* Copies a file, or a folder with all it holds, replacing what stands at the target. */
static int copy_tree(const char *from, const char *to) {
    struct stat st;
    if (stat(from, &st) != 0) return errno;
    if (S_ISDIR(st.st_mode)) {
        DIR *dir = opendir(from);
        struct dirent *e;
        char a[4096], b[4096];
        if (dir == NULL) return errno;
        if (mkdir(to, st.st_mode & 0777) != 0 && errno != EEXIST) { closedir(dir); return errno; }
        while ((e = readdir(dir)) != NULL) {
            if (strcmp(e->d_name, ".") == 0 || strcmp(e->d_name, "..") == 0) continue;
            join(a, sizeof a, from, e->d_name);
            join(b, sizeof b, to, e->d_name);
            int rc = copy_tree(a, b);
            if (rc) { closedir(dir); return rc; }
        }
        closedir(dir);
        return 0;
    }
    FILE *in = fopen(from, "rb");
    if (in == NULL) return errno;
    FILE *out = fopen(to, "wb");
    if (out == NULL) { int rc = errno; fclose(in); return rc; }
    char buf[65536];
    size_t n;
    int rc = 0;
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) {
        if (fwrite(buf, 1, n, out) != n) { rc = errno ? errno : EIO; break; }
    }
    fclose(in);
    if (fclose(out) != 0 && rc == 0) rc = errno;
    if (rc == 0) chmod(to, st.st_mode & 07777);
    return rc;
}

static int same_file(const char *a, const char *b) {
    struct stat sa, sb;
    return stat(a, &sa) == 0 && stat(b, &sb) == 0 && sa.st_dev == sb.st_dev && sa.st_ino == sb.st_ino;
}

static int move_tree(const char *from, const char *to) {
    if (rename(from, to) == 0) return 0;
    if (errno != EXDEV) return errno;
    int rc = copy_tree(from, to);
    return rc ? rc : remove_tree(from);
}

/* A free name beside target, as the shell gives a copy: "a - Copy.txt", "a - Copy (2).txt" ... */
static void collision_name(char *out, size_t size, const char *target) {
    const char *name = base_name(target);
    const char *dot = strrchr(name, '.');
    int stem = (int)((dot && dot != name) ? dot - target : (long)strlen(target));
    const char *ext = target + stem;
    snprintf(out, size, "%.*s - Copy%s", stem, target, ext);
    for (int i = 2; access(out, F_OK) == 0; i++)
        snprintf(out, size, "%.*s - Copy (%d)%s", stem, target, i, ext);
}

/* Moves a path into the user's trash, with the info file that lets it be restored. */
static int trash(const char *path) {
    char base[4096], files[4096], info[4096], target[4096], infofile[4096], full[4096], stamp[32];
    const char *xdg = getenv("XDG_DATA_HOME");
    if (xdg && *xdg) snprintf(base, sizeof base, "%s/Trash", xdg);
    else snprintf(base, sizeof base, "%s/.local/share/Trash", getenv("HOME") ? getenv("HOME") : "");
    snprintf(files, sizeof files, "%s/files", base);
    snprintf(info, sizeof info, "%s/info", base);
    if (make_dirs(files) || make_dirs(info)) return errno ? errno : EIO;
    if (realpath(path, full) == NULL) return errno;
    const char *name = base_name(full);
    join(target, sizeof target, files, name);
    for (int i = 2; access(target, F_OK) == 0; i++) {
        char numbered[4096];
        snprintf(numbered, sizeof numbered, "%s.%d", name, i);
        join(target, sizeof target, files, numbered);
    }
    snprintf(infofile, sizeof infofile, "%s/%s.trashinfo", info, base_name(target));
    time_t now = time(NULL);
    strftime(stamp, sizeof stamp, "%Y-%m-%dT%H:%M:%S", localtime(&now));
    FILE *f = fopen(infofile, "w");
    if (f == NULL) return errno;
    fprintf(f, "[Trash Info]\nPath=");
    for (const unsigned char *c = (const unsigned char *)full; *c; c++) {
        if (isalnum(*c) || strchr("/-_.~", *c)) fputc(*c, f); else fprintf(f, "%%%02X", *c);
    }
    fprintf(f, "\nDeletionDate=%s\n", stamp);
    fclose(f);
    int rc = move_tree(full, target);
    if (rc) unlink(infofile);
    return rc;
}

int SHFileOperationA(SHFILEOPSTRUCT *op) {
    int result = 0;
    const char *to = op->pTo;
    op->fAborted = 0;
    for (const char *from = op->pFrom; from != NULL; from = next_entry(from)) {
        char target[4096];
        int rc;
        if (access(from, F_OK) != 0) {
            result = errno;
            if (op->fFlags & FOF_MULTIDESTFILES) to = next_entry(to);
            continue;
        }
        if (op->wFunc == FO_DELETE) {
            rc = (op->fFlags & FOF_ALLOWUNDO) ? trash(from) : remove_tree(from);
        } else if (op->wFunc == FO_MOVE || op->wFunc == FO_COPY) {
            if (to == NULL || *to == '\0') { result = EINVAL; continue; }
            if (op->fFlags & FOF_MULTIDESTFILES) {
                snprintf(target, sizeof target, "%s", to);
                to = next_entry(to);
            } else {
                make_dirs(to);
                join(target, sizeof target, to, base_name(from));
            }
            /* A copy onto itself always gets a new name, as the shell gives it. */
            if (op->wFunc == FO_COPY && access(target, F_OK) == 0
                && ((op->fFlags & FOF_RENAMEONCOLLISION) || same_file(from, target))) {
                char free_name[4096];
                collision_name(free_name, sizeof free_name, target);
                snprintf(target, sizeof target, "%s", free_name);
            }
            rc = op->wFunc == FO_MOVE ? move_tree(from, target) : copy_tree(from, target);
        } else {
            rc = EINVAL;
        }
        if (rc) result = rc;
    }
    return result;
}
