/* Stand-in for the closed native utility library the Outlook add-in in src/ binds as
 * selnemex-util.dll (src/SelnemexUtil.vb, src/SelnemexKvStore.vb); under Mono it loads this
 * file built as libselnemex-util.so. Only what the add-in and the toolkit stand-in use:
 * a key/value store kept as one file per key in a folder.
 * Strings are UTF-8. Buffers handed out are malloc'd; the caller frees them with ruClear. */
#define _POSIX_C_SOURCE 200809L
#include <dirent.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include "selnemex-util.h"

typedef struct { int unused; char dir[]; } Store; /* one block, so ruClear frees it; dir ends in '/' */

/* The text names the failure for a reader only: the add-in asks this library for no last error. */
static int fail(int code, const char *why, ...) { (void)why; return code; }

void *ruClear(void *o) { free(o); return NULL; }

static int isdir(const char *p)
{
    struct stat st;
    return stat(p, &st) == 0 && S_ISDIR(st.st_mode);
}

void *ruNewFileStore(const char *folder, int *code)
{
    int dummy;
    size_t n;
    Store *s;
    char *p;
    if (!code) code = &dummy;
    *code = 2;
    if (!folder || !*folder) { fail(2, "no store folder given"); return NULL; }
    n = strlen(folder);
    if (!(s = malloc(sizeof *s + n + 2))) { *code = fail(68, "out of memory"); return NULL; }
    strcpy(s->dir, folder);
    for (p = s->dir; *p; p++) if (*p == '\\') *p = '/';
    while (n > 1 && s->dir[n - 1] == '/') s->dir[--n] = 0;
    for (p = s->dir + 1; ; p++) {           /* mkdir -p */
        char c = *p;
        int r;
        if (c && c != '/') continue;
        *p = 0;
        r = mkdir(s->dir, 0700) == 0 || errno == EEXIST;
        *p = c;
        if (!r || !c) break;
    }
    if (!isdir(s->dir)) {
        *code = fail(69, "cannot create store folder %s: %s", s->dir, strerror(errno));
        free(s);
        return NULL;
    }
    strcat(s->dir, "/");
    *code = 0;
    return s;
}

/* "<folder>/<key>" or NULL (bad key: empty, ".", "..", or containing '/') */
static char *keypath(void *kvs, const char *key)
{
    Store *s = kvs;
    char *p;
    if (!s || !key || !*key || strchr(key, '/') || !strcmp(key, ".") || !strcmp(key, ".."))
        return NULL;
    if ((p = malloc(strlen(s->dir) + strlen(key) + 1))) strcat(strcpy(p, s->dir), key);
    return p;
}

int ruFileStoreSet(void *kvs, const char *key, const char *val, int64_t len)
{
    char *path = keypath(kvs, key);
    FILE *f;
    int ok;
    if (!path) return fail(2, "missing store or invalid key");
    if (!val) {                              /* delete; a missing file is fine */
        ok = remove(path) == 0 || errno == ENOENT;
        free(path);
        return ok ? 0 : fail(69, "cannot delete key %s", key);
    }
    if (len < 0) len = (int64_t)strlen(val);
    f = fopen(path, "wb");
    free(path);
    if (!f) return fail(69, "cannot write key %s: %s", key, strerror(errno));
    ok = fwrite(val, 1, (size_t)len, f) == (size_t)len;
    ok = (fclose(f) == 0) && ok;
    return ok ? 0 : fail(69, "cannot write key %s", key);
}

int ruFileStoreGet(void *kvs, const char *key, char **val, int64_t *len)
{
    char *path = keypath(kvs, key), *buf = NULL;
    FILE *f;
    long n;
    if (val) *val = NULL;
    if (len) *len = 0;
    if (!path || !val) { free(path); return fail(2, "missing store, key or out parameter"); }
    f = fopen(path, "rb");
    free(path);
    if (!f) return fail(2, "key %s not found", key);
    if (fseek(f, 0, SEEK_END) == 0 && (n = ftell(f)) >= 0 && fseek(f, 0, SEEK_SET) == 0
        && (buf = malloc((size_t)n + 1)) && fread(buf, 1, (size_t)n, f) == (size_t)n) {
        fclose(f);
        buf[n] = 0;
        *val = buf;
        if (len) *len = n;
        return 0;
    }
    fclose(f);
    free(buf);
    return fail(69, "cannot read key %s", key);
}

int ruFileStoreList(void *kvs, const char *prefix, char **result)
{
    Store *s = kvs;
    DIR *d;
    struct dirent *e;
    char *out;
    size_t n = 0, plen = prefix ? strlen(prefix) : 0;
    if (result) *result = NULL;
    if (!s || !result) return fail(2, "missing store or out parameter");
    if (!(d = opendir(s->dir))) return fail(69, "cannot list %s", s->dir);
    out = calloc(1, 1);
    while (out && (e = readdir(d))) {           /* regular files whose name starts with prefix */
        struct stat st;
        size_t l = strlen(e->d_name);
        char *path = keypath(kvs, e->d_name), *grown;
        int keep = path && !strncmp(e->d_name, prefix ? prefix : "", plen)
                   && stat(path, &st) == 0 && S_ISREG(st.st_mode);
        free(path);
        if (!keep) continue;
        if (!(grown = realloc(out, n + l + 2))) { free(out); out = NULL; break; }
        out = grown;
        if (n) out[n++] = '\n';
        memcpy(out + n, e->d_name, l + 1);
        n += l;
    }
    closedir(d);
    if (!out) return fail(68, "out of memory");
    *result = out;
    return 0;
}
