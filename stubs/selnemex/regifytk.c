/* Stand-in for the closed native toolkit library that the Outlook add-in in src/ binds with
 * DllImport (src/SelnemexToolkit.vb); Mono loads it as libregifytk.so. Not secure: tests only.
 * Provider = local directory (path or file:// URL) with "accounts" (login TAB password TAB
 * email TAB real name per line) and keys/<id> (lines "key: <64 hex>", "sender: ", "recipients: ").
 * Identity file: line "RGF-STANDIN-IDENTITY 1", then provider=, login=, password= lines.
 * Container: "RGF-STANDIN 1\n", "name: value\n" lines (id sender sendername recipients subject
 * days date), "\n", payload XORed with a keystream from the 32-byte key. Plain payload: "RGFP",
 * [body], u32 count, per attachment [name] [data]; [x] = u32 LE length + bytes. */
#define _POSIX_C_SOURCE 200809L
#include <limits.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include "selnemex-util.h"

/* rtkCtxOpt (42..70), rtkMsgContent (23..41), rtkEventType */
enum { O_PROXY = 42, O_PROXY_PASS = 45, O_PROVIDER = 46, O_USER = 47, O_PASS = 48,
       O_IDENTITY = 50, O_DEFAULT_DAYS = 52, O_USER_DATA = 60, O_LOGIN_URL = 70,
       NOPT = O_LOGIN_URL - O_PROXY + 1 };
enum { M_SENDER = 23, M_SENDER_NAME = 24, M_SENDER_INFO = 25, M_RECIPIENTS = 27, M_SUBJECT = 28,
       M_BODY = 29, M_DATE = 31, M_DAYS = 32, M_HTML = 41, NPIECE = M_HTML - M_SENDER + 1 };
enum { E_CONNECTING = 124, E_LOGIN = 126, E_LOGIN_SUCCESS = 127, E_CREATE_RGF = 130,
       E_OPEN_RGF = 131, E_RGF_CREATED = 132, E_RGF_PARSED = 134, E_START_TRANSACTION = 135,
       E_REQUEST_KEY = 136, E_TRANSACTION_FAILED = 137, E_TRANSACTION_DONE = 138,
       E_RGF_DECRYPTED = 139 };

#define MAGIC "RGF-STANDIN 1\n"
#define ID_MAGIC "RGF-STANDIN-IDENTITY 1"

typedef void (*ProgressCb)(int eventType, void *user);
typedef struct {
    void *store;                    /* ruNewFileStore handle, owned by the caller */
    char *opt[NOPT], *out[NOPT];    /* option values; copies handed out by rtkGet */
    int logged_in;
    char *dir, *email;              /* provider directory and e-mail of the logged-in user */
    ProgressCb cb;
    void *cbuser;
} Ctx;
typedef struct { char *name; unsigned char *data; int len; } Att;
typedef struct {
    Ctx *ctx;
    char *p[NPIECE], *out[NPIECE];  /* pieces; copies handed out by rtkMsgGet */
    Att **att;
    int natt, next;                 /* next: the attachment rtkGetAttachment hands out next */
    char *id;                       /* rtkParse: message id and encrypted payload */
    unsigned char *payload;
    size_t plen;
} Msg;
typedef struct { unsigned char *d; size_t n, cap; } Buf;

#define OPT(c, o) ((c)->opt[(o) - O_PROXY])
#define PIECE(m, x) ((m)->p[(x) - M_SENDER])

static const char *store_keys[] = { "proxy", "pacUrl", "proxyUser", "proxyPass", "providerUrl",
                                    "selnemexUser", "selnemexPass", "identity", "userData",
                                    "keyTest" };
static char lasterr[512];

/* ---- helpers ---- */

static int fail(int code, const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    vsnprintf(lasterr, sizeof lasterr, fmt, ap);
    va_end(ap);
    return code;
}

static void *xalloc(void *p, size_t n)   /* realloc; out of memory aborts (test stand-in) */
{
    if (!(p = realloc(p, n ? n : 1))) abort();
    return p;
}
static void *xzalloc(size_t n) { return memset(xalloc(NULL, n), 0, n); }

static char *dupn(const char *s, size_t n)
{
    char *d = xalloc(NULL, n + 1);
    memcpy(d, s, n);
    d[n] = 0;
    return d;
}
static char *sdup(const char *s) { return s ? dupn(s, strlen(s)) : NULL; }
static void setstr(char **slot, const char *v) { char *n = sdup(v); free(*slot); *slot = n; }
static const char *nz(const char *s) { return s ? s : ""; }

static char *join(const char *a, const char *b, const char *c)   /* a+b+c, malloc'd */
{
    size_t la = strlen(a), lb = strlen(b);
    char *r = xalloc(NULL, la + lb + strlen(c) + 1);
    strcpy(r, a);
    strcpy(r + la, b);
    strcpy(r + la + lb, c);
    return r;
}

static void emit(Ctx *c, int ev) { if (c->cb) c->cb(ev, c->cbuser); }

static void put(Buf *b, const void *p, size_t n)
{
    if (!n) return;
    if (b->n + n > b->cap) b->d = xalloc(b->d, b->cap = (b->n + n) * 2 + 64);
    memcpy(b->d + b->n, p, n);
    b->n += n;
}
static void puts_(Buf *b, const char *s) { put(b, s, strlen(s)); }
static void put32(Buf *b, uint32_t v)
{
    int i;
    for (i = 0; i < 4; i++, v >>= 8) put(b, (unsigned char[1]){ (unsigned char)v }, 1);
}
static void putline(Buf *b, const char *name, const char *v)  /* CR/LF in v become spaces */
{
    puts_(b, name);
    puts_(b, ": ");
    for (v = nz(v); *v; v++) put(b, (*v == '\r' || *v == '\n') ? " " : v, 1);
    puts_(b, "\n");
}
static void put_json(Buf *b, const char *s)
{
    puts_(b, "\"");
    for (; *s; s++) {
        if (*s == '"' || *s == '\\') puts_(b, "\\");
        put(b, (unsigned char)*s < 0x20 ? " " : s, 1);
    }
    puts_(b, "\"");
}

static char *read_file(const char *path)   /* whole file, NUL-terminated; NULL if unreadable */
{
    FILE *f = fopen(path, "rb");
    Buf b = { 0 };
    char tmp[4096];
    size_t n;
    if (!f) return NULL;
    while ((n = fread(tmp, 1, sizeof tmp, f)) > 0) put(&b, tmp, n);
    fclose(f);
    put(&b, "", 1);
    return (char *)b.d;
}

static char *next_line(const char **s)   /* malloc'd, trailing CR dropped; NULL at the end */
{
    const char *l = *s;
    size_t n = strcspn(l, "\n");
    if (!*l) return NULL;
    *s += n + (l[n] == '\n');
    return dupn(l, n && l[n - 1] == '\r' ? n - 1 : n);
}

static void fix_slashes(char *p) { for (; *p; p++) if (*p == '\\') *p = '/'; }

static int isdir(const char *p)
{
    struct stat st;
    return stat(p, &st) == 0 && S_ISDIR(st.st_mode);
}

static char *store_get(void *st, const char *key)   /* trailing CR/LF removed; NULL if absent */
{
    char *v = NULL;
    int64_t n = 0;
    if (!st || ruFileStoreGet(st, key, &v, &n) != 0 || !v) return NULL;
    while (n > 0 && (v[n - 1] == '\n' || v[n - 1] == '\r')) v[--n] = 0;
    return v;
}
static void store_put(void *st, const char *key, const char *v)
{
    if (st) ruFileStoreSet(st, key, v, -1);
}

/* is addr one of the comma-separated entries in list (spaces trimmed, case ignored)? */
static int in_list(const char *addr, const char *list)
{
    size_t n = strlen(addr);
    while (list && *list) {
        const char *e = list + strcspn(list, ","), *s = list, *t = e;
        while (s < t && *s == ' ') s++;
        while (t > s && t[-1] == ' ') t--;
        if ((size_t)(t - s) == n && n && !strncasecmp(s, addr, n)) return 1;
        list = *e ? e + 1 : e;
    }
    return 0;
}

/* keystream cipher: a stand-in, not real cryptography */
static uint64_t mix64(uint64_t z)
{
    z += 0x9e3779b97f4a7c15ULL;
    z = (z ^ (z >> 30)) * 0xbf58476d1ce4e5b9ULL;
    z = (z ^ (z >> 27)) * 0x94d049bb133111ebULL;
    return z ^ (z >> 31);
}
static void stream_xor(const unsigned char key[32], unsigned char *d, size_t n)
{
    uint64_t k[4] = { 0, 0, 0, 0 };
    size_t i, j;
    for (i = 0; i < 32; i++) k[i / 8] |= (uint64_t)key[i] << (8 * (i % 8));
    for (i = 0; i < n; i += 8) {
        uint64_t s = mix64(mix64(mix64(mix64(k[0] ^ (i / 8)) ^ k[1]) ^ k[2]) ^ k[3]);
        for (j = 0; j < 8 && i + j < n; j++) d[i + j] ^= (unsigned char)(s >> (8 * j));
    }
}

static int random_hex(char *out, size_t nbytes, unsigned char *raw)
{
    FILE *f = fopen("/dev/urandom", "rb");
    int ok = f && fread(raw, 1, nbytes, f) == nbytes;
    if (f) fclose(f);
    while (ok && nbytes--) out += sprintf(out, "%02x", *raw++);
    return ok;
}

/* ---- attachments ---- */

static Att *att_new(const char *name, const void *data, int len)
{
    Att *a = xalloc(NULL, sizeof *a);
    a->name = sdup(name);
    a->data = xalloc(NULL, (size_t)len);
    a->len = len;
    if (len > 0) memcpy(a->data, data, (size_t)len);
    return a;
}

int rtkFreeAttachment(void *att)
{
    Att *a = att;
    if (a) { free(a->name); free(a->data); free(a); }
    return 0;
}

static void free_atts(Msg *m)
{
    while (m->natt > 0) rtkFreeAttachment(m->att[--m->natt]);
    free(m->att);
    m->att = NULL;
    m->next = 0;
}

static void add_att(Msg *m, Att *a)
{
    m->att = xalloc(m->att, (size_t)(m->natt + 1) * sizeof *m->att);
    m->att[m->natt++] = a;
}

int rtkAttGetName(void *att, char **name)
{
    Att *a = att;
    return a && name ? (*name = a->name, 0) : fail(2, "missing parameter");
}

int rtkAttGetData(void *att, void **data, int *len)
{
    Att *a = att;
    return a && data && len ? (*data = a->data, *len = a->len, 0) : fail(2, "missing parameter");
}

/* ---- library level ---- */

const char *rtkLastError(void) { return lasterr; }   /* stays the library's */

/* ---- context ---- */

/* identity text -> v[0..2] = provider, login, password (all required); 0 or 11 */
static int parse_identity(const char *text, char *v[3])
{
    static const char *names[3] = { "provider=", "login=", "password=" };
    char *l = next_line(&text);
    int i, ok = l && !strcmp(l, ID_MAGIC);
    for (i = 0; i < 3; i++) v[i] = NULL;
    for (; ok && l; free(l), l = next_line(&text))
        for (i = 0; i < 3; i++)
            if (!strncmp(l, names[i], strlen(names[i]))) setstr(&v[i], l + strlen(names[i]));
    free(l);
    if (ok && v[0] && *v[0] && v[1] && *v[1] && v[2]) return 0;
    for (i = 0; i < 3; i++) { free(v[i]); v[i] = NULL; }
    return fail(11, "invalid identity file");
}

int rtkNewContext(void **pctx, void *storage, const char *providerUrl, const char *username,
                  const char *password)
{
    const char *args[3] = { providerUrl, username, password };
    char *idv[3] = { NULL, NULL, NULL }, *ident;
    Ctx *c;
    int i;
    if (!pctx) return fail(2, "no context pointer");
    *pctx = c = xzalloc(sizeof *c);
    c->store = storage;
    if ((ident = store_get(storage, "identity"))) parse_identity(ident, idv);
    free(ident);
    for (i = 0; i < 3; i++) {    /* argument, else installed identity, else plain store key */
        OPT(c, O_PROVIDER + i) = args[i] ? sdup(args[i]) : idv[i] ? sdup(idv[i])
                                 : store_get(storage, store_keys[4 + i]);
        free(idv[i]);
    }
    for (i = 0; i < 4; i++) OPT(c, O_PROXY + i) = store_get(storage, store_keys[i]);
    OPT(c, O_USER_DATA) = store_get(storage, "userData");
    return 0;
}

int rtkLogout(void *ctx)    /* RTK_USER_DATA stays */
{
    Ctx *c = ctx;
    if (!c) return fail(2, "no context");
    free(c->dir);
    free(c->email);
    c->dir = c->email = NULL;
    c->logged_in = 0;
    return 0;
}

int rtkFreeContext(void *ctx)
{
    Ctx *c = ctx;
    int i;
    if (!c) return 0;
    for (i = 0; i < NOPT; i++) { free(c->opt[i]); free(c->out[i]); }
    rtkLogout(c);
    free(c);
    return 0;
}

int rtkProgressCallback(void *ctx, ProgressCb cb, void *user)
{
    if (!ctx) return fail(2, "no context");
    ((Ctx *)ctx)->cb = cb;
    ((Ctx *)ctx)->cbuser = user;
    return 0;
}

static int set_identity(Ctx *c, const char *file)
{
    char *path = sdup(file), *text, *v[3];   /* file is non-NULL */
    int i, rc;
    fix_slashes(path);
    if (!(text = read_file(path))) rc = fail(65, "cannot open the identity file %s", nz(path));
    else if (!(rc = parse_identity(text, v))) {
        store_put(c->store, "identity", text);
        for (i = 0; i < 3; i++) { free(OPT(c, O_PROVIDER + i)); OPT(c, O_PROVIDER + i) = v[i]; }
        setstr(&OPT(c, O_IDENTITY), path);
    }
    free(text);
    free(path);
    return rc;
}

int rtkSet(void *ctx, int opt, const char *value)
{
    Ctx *c = ctx;
    if (!c || opt < O_PROXY || opt > O_LOGIN_URL) return fail(2, "no context or unknown option");
    if (opt == O_IDENTITY && value) return set_identity(c, value);
    setstr(&OPT(c, opt), value);
    if (opt <= O_PROXY_PASS) store_put(c->store, store_keys[opt - O_PROXY], value);
    return 0;
}

int rtkGet(void *ctx, int opt, char **value)
{
    Ctx *c = ctx;
    if (!c || !value) return fail(2, "no context or out parameter");
    if (opt < O_PROXY || opt > O_LOGIN_URL) { *value = (char *)""; return 0; }
    setstr(&c->out[opt - O_PROXY], nz(OPT(c, opt)));
    *value = c->out[opt - O_PROXY];
    return 0;
}

int rtkLogin(void *ctx)
{
    Ctx *c = ctx;
    const char *url, *user, *pass, *s;
    char *dir, *path, *text, *l, *f[4];
    int i, rc = 10;
    if (!c) return fail(2, "no context");
    rtkLogout(c);
    url = OPT(c, O_PROVIDER);
    user = OPT(c, O_USER);
    pass = nz(OPT(c, O_PASS));
    emit(c, E_CONNECTING);
    if (!url || !*url || !user || !*user) {
        emit(c, E_TRANSACTION_FAILED);
        return fail(2, "no provider or no login configured");
    }
    dir = sdup(strncmp(url, "file://", 7) ? url : url + 7);   /* provider directory */
    fix_slashes(dir);
    for (i = (int)strlen(dir); i > 1 && dir[i - 1] == '/'; ) dir[--i] = 0;
    path = join(dir, "/", "accounts");
    text = isdir(dir) ? read_file(path) : NULL;
    free(path);
    if (!text) rc = fail(58, "cannot reach provider %s", url);
    else emit(c, E_LOGIN);
    for (s = nz(text); rc == 10 && (l = next_line(&s)); free(l)) {
        for (i = 0, f[0] = l; i < 3 && f[i]; i++)          /* split into 4 TAB fields */
            if ((f[i + 1] = strchr(f[i], '\t'))) *f[i + 1]++ = 0;
        if (i == 3 && f[3] && !strcmp(f[0], user) && !strcmp(f[1], pass)) {
            Buf j = { 0 };
            puts_(&j, "{\"email\":");
            put_json(&j, f[2]);
            puts_(&j, ",\"name\":");
            put_json(&j, f[3]);
            put(&j, "}", 2);
            c->email = sdup(f[2]);
            free(OPT(c, O_USER_DATA));
            OPT(c, O_USER_DATA) = (char *)j.d;
            store_put(c->store, "userData", (char *)j.d);
            path = join("file://", dir, "/overview.php?user=");
            free(OPT(c, O_LOGIN_URL));
            OPT(c, O_LOGIN_URL) = join(path, user, "");
            free(path);
            rc = 0;
        }
    }
    free(text);
    if (rc) {
        free(dir);
        emit(c, E_TRANSACTION_FAILED);
        return rc == 10 ? fail(10, "invalid login or password for %s", user) : rc;
    }
    c->dir = dir;
    c->logged_in = 1;
    emit(c, E_LOGIN_SUCCESS);
    return 0;
}

/* ---- messages ---- */

int rtkNewMsg(void *ctx, void **pmsg, int type)
{
    Msg *m;
    (void)type;    /* every message type is handled alike */
    if (!ctx || !pmsg) return fail(2, "no context or message pointer");
    *pmsg = m = xzalloc(sizeof *m);
    m->ctx = ctx;
    return 0;
}

int rtkFreeMsg(void *msg)
{
    Msg *m = msg;
    int i;
    if (!m) return 0;
    for (i = 0; i < NPIECE; i++) { free(m->p[i]); free(m->out[i]); }
    free_atts(m);
    free(m->id);
    free(m->payload);
    free(m);
    return 0;
}

int rtkMsgSet(void *msg, int piece, const char *value)
{
    Msg *m = msg;
    if (!m || piece < M_SENDER || piece > M_HTML) return fail(2, "no message or unknown piece");
    setstr(&PIECE(m, piece), value);
    return 0;
}

int rtkMsgGet(void *msg, int piece, char **out)
{
    Msg *m = msg;
    if (!m || !out) return fail(2, "no message or out parameter");
    if (piece < M_SENDER || piece > M_HTML) { *out = (char *)""; return 0; }
    setstr(&m->out[piece - M_SENDER], nz(PIECE(m, piece)));
    *out = m->out[piece - M_SENDER];
    return 0;
}

int rtkAddAttachment(void *msg, const char *filename, const void *data, int length)
{
    if (!msg || !filename || length < 0 || (!data && length > 0))
        return fail(2, "missing attachment parameters");
    add_att(msg, att_new(filename, data, length));
    return 0;
}

int rtkGetAttachment(void *msg, void **att)
{
    Msg *m = msg;
    Att *a;
    if (!m || !att) return fail(2, "no message or out parameter");
    *att = NULL;
    if (m->next >= m->natt) return 0;
    a = m->att[m->next++];
    *att = att_new(a->name, a->data, a->len);
    return 0;
}

#define HOW "To read it, open the attached .rgf file with the add-in for protected messages " \
            "or at your provider."

int rtkEncrypt(void *msg, void **patt)
{
    Msg *m = msg;
    Ctx *c;
    unsigned char key[32], idb[16];
    char id[33], keyhex[65], date[32], *name;
    const char *rcpt, *info;
    Buf pl = { 0 }, h = { 0 }, kf = { 0 };
    time_t now = time(NULL);
    void *keys;
    int i, ok;
    if (!m || !patt) return fail(2, "no message or attachment pointer");
    *patt = NULL;
    c = m->ctx;
    rcpt = PIECE(m, M_RECIPIENTS);
    info = PIECE(m, M_SENDER_INFO);
    if (!c->logged_in) return fail(1, "not logged in");
    if (!rcpt || !*rcpt) return fail(2, "no recipients");
    emit(c, E_CREATE_RGF);
    if (!random_hex(keyhex, 32, key) || !random_hex(id, 16, idb))
        return fail(59, "no random bytes");

    put(&pl, "RGFP", 4);                                         /* payload */
    put32(&pl, (uint32_t)strlen(nz(PIECE(m, M_BODY))));
    puts_(&pl, nz(PIECE(m, M_BODY)));
    put32(&pl, (uint32_t)m->natt);
    for (i = 0; i < m->natt; i++) {
        put32(&pl, (uint32_t)strlen(m->att[i]->name));
        puts_(&pl, m->att[i]->name);
        put32(&pl, (uint32_t)m->att[i]->len);
        put(&pl, m->att[i]->data, (size_t)m->att[i]->len);
    }
    stream_xor(key, pl.d, pl.n);

    strftime(date, sizeof date, "%Y-%m-%d %H:%M:%S", gmtime(&now));
    puts_(&h, MAGIC);                                            /* clear header */
    putline(&h, "id", id);
    putline(&h, "sender", PIECE(m, M_SENDER));
    if (!info || strcmp(info, "0")) putline(&h, "sendername", PIECE(m, M_SENDER_NAME));
    putline(&h, "recipients", rcpt);
    putline(&h, "subject", PIECE(m, M_SUBJECT));
    putline(&h, "days", PIECE(m, M_DAYS) ? PIECE(m, M_DAYS) : OPT(c, O_DEFAULT_DAYS));
    putline(&h, "date", date);
    puts_(&h, "\n");
    put(&h, pl.d, pl.n);
    free(pl.d);
    if (h.n > INT_MAX) { free(h.d); return fail(96, "message too large"); }

    emit(c, E_START_TRANSACTION);                                /* key to the provider */
    putline(&kf, "key", keyhex);
    putline(&kf, "sender", PIECE(m, M_SENDER));
    putline(&kf, "recipients", rcpt);
    name = join(c->dir, "/keys", "");
    keys = isdir(c->dir) ? ruNewFileStore(name, &i) : NULL;
    ok = keys && ruFileStoreSet(keys, id, (char *)kf.d, (int64_t)kf.n) == 0;
    ruClear(keys);
    free(name);
    free(kf.d);
    if (!ok) {
        free(h.d);
        emit(c, E_TRANSACTION_FAILED);
        return fail(58, "cannot store the key at provider %s", c->dir);
    }
    emit(c, E_TRANSACTION_DONE);

    name = join(id, ".rgf", "");
    *patt = att_new(name, h.d, (int)h.n);
    free(name);
    free(h.d);
    setstr(&PIECE(m, M_HTML), "<html><body><p>@SENDERNAME@ (@SENDERADDRESS@) sent you a "
           "protected message.</p>\n<p>" HOW "</p></body></html>\n");
    emit(c, E_RGF_CREATED);
    return 0;
}

int rtkParse(void *ctx, const void *data, int len, void **pmsg)
{
    static const char *names[] = { "sender", "sendername", "recipients", "subject", "days",
                                   "date", "id" };
    static const int pieces[] = { M_SENDER, M_SENDER_NAME, M_RECIPIENTS, M_SUBJECT, M_DAYS,
                                  M_DATE };
    const char *s = data, *end = NULL, *p;
    char *hdr, *l, *v;
    Msg *m;
    size_t n = len > 0 ? (size_t)len : 0, ml = strlen(MAGIC), i;
    if (!ctx || !data || !pmsg) return fail(2, "missing parameters");
    *pmsg = NULL;
    emit(ctx, E_OPEN_RGF);
    for (i = ml - 1; n >= ml && i + 1 < n && !end; i++)
        if (s[i] == '\n' && s[i + 1] == '\n') end = s + i + 1;  /* the empty line */
    if (n < ml || memcmp(s, MAGIC, ml) || !end) return fail(62, "no container header");
    m = xzalloc(sizeof *m);
    m->ctx = ctx;
    hdr = dupn(s + ml, (size_t)(end - s) - ml);
    for (p = hdr; (l = next_line(&p)); free(l)) {
        if (!(v = strstr(l, ": "))) continue;
        *v = 0;
        for (i = 0; i < 7; i++)
            if (!strcmp(l, names[i])) setstr(i < 6 ? &PIECE(m, pieces[i]) : &m->id, v + 2);
    }
    free(hdr);
    m->plen = n - (size_t)(end + 1 - s);
    if (!m->id || !*m->id || strspn(m->id, "0123456789abcdef") != strlen(m->id)) {
        rtkFreeMsg(m);
        return fail(62, "header information not found");
    }
    m->payload = xalloc(NULL, m->plen);
    memcpy(m->payload, end + 1, m->plen);
    *pmsg = m;
    emit(ctx, E_RGF_PARSED);
    return 0;
}

static uint32_t get32(const unsigned char *p)
{
    return p[0] | (uint32_t)p[1] << 8 | (uint32_t)p[2] << 16 | (uint32_t)p[3] << 24;
}

/* u32 length + bytes at *p (advanced past them); NULL when that runs past e */
static const unsigned char *take(const unsigned char **p, const unsigned char *e, uint32_t *n)
{
    const unsigned char *r;
    if (e - *p < 4) return NULL;
    *n = get32(*p);
    r = *p + 4;
    if ((size_t)(e - r) < *n) return NULL;
    *p = r + *n;
    return r;
}

int rtkDecrypt(void *msg)
{
    Msg *m = msg;
    Ctx *c;
    unsigned char key[32], *d;
    const unsigned char *p, *e, *body = NULL, *nm, *dt;
    char *path, *kt, *k, *name;
    uint32_t bl, cnt, nl, dl, i;
    unsigned x;
    int ok;
    if (!m) return fail(2, "no message");
    c = m->ctx;
    if (!c->logged_in) return fail(1, "not logged in");
    if (!m->id) return fail(62, "message was not parsed");
    if (!in_list(c->email, PIECE(m, M_SENDER)) && !in_list(c->email, PIECE(m, M_RECIPIENTS)))
        return fail(25, "%s is not a recipient of this message", c->email);
    emit(c, E_REQUEST_KEY);
    path = join(c->dir, "/keys/", m->id);
    kt = read_file(path);
    free(path);
    k = kt ? strstr(kt, "key: ") : NULL;
    for (i = 0, ok = k != NULL; ok && i < 32; i++)
        if ((ok = sscanf(k + 5 + 2 * i, "%2x", &x) == 1)) key[i] = (unsigned char)x;
    free(kt);
    if (!ok) {
        emit(c, E_TRANSACTION_FAILED);
        return fail(20, "the provider has no key for message %s", m->id);
    }
    d = xalloc(NULL, m->plen + 4);      /* 4 spare bytes keep p = d + 4 inside */
    memcpy(d, m->payload, m->plen);
    stream_xor(key, d, m->plen);
    p = d + 4;
    e = d + m->plen;
    ok = m->plen >= 4 && !memcmp(d, "RGFP", 4) && (body = take(&p, e, &bl)) && e - p >= 4;
    if (ok) {
        free_atts(m);
        free(PIECE(m, M_BODY));
        PIECE(m, M_BODY) = dupn((const char *)body, bl);
        cnt = get32(p);
        p += 4;
        for (i = 0; i < cnt; i++) {
            if (!(ok = (nm = take(&p, e, &nl)) && (dt = take(&p, e, &dl)) && dl <= INT_MAX))
                break;
            name = dupn((const char *)nm, nl);
            add_att(m, att_new(name, dt, (int)dl));
            free(name);
        }
    }
    free(d);
    if (!ok) return fail(62, "payload damaged");
    emit(c, E_RGF_DECRYPTED);
    return 0;
}
