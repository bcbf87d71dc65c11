/*
 * Stands for the Windows kernel32.dll functions this project calls under Mono on Linux:
 *   GetPrivateProfileStringA, WritePrivateProfileStringA, GetPrivateProfileSectionA
 *     (005 EvveTix and 006 GartaNex through MdlRWini.vb: INI files read and written as Windows does),
 *   _lopen, CloseHandle (004 CalvoRio IOHelper: folder cleaning and the occupied test).
 * Built with gcc into libkernel32.so by kernel32.proj; the programs find it beside their output.
 * Strings are the bytes Mono marshals (UTF-8); INI text is kept byte for byte, written with CRLF.
 * VB "Declare" passes ByVal String as VBByRefStr: after the call Mono decodes as many bytes of each buffer as the
 * string had characters, which fails midway through a multi-byte character; vb_safe() ends each buffer there.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <fcntl.h>
#include <unistd.h>
#include <dirent.h>
#include <sys/stat.h>

/* Windows paths: backslashes become slashes and a drive letter is dropped, as MONO_IOMAP=all does. */
static char *unix_path(const char *p)
{
    if (p == NULL) return NULL;
    if (isalpha((unsigned char)p[0]) && p[1] == ':') p += 2;
    char *s = strdup(p);
    for (char *c = s; *c; c++) if (*c == '\\') *c = '/';
    return s;
}

/* Length of a UTF-8 sequence from its lead byte. */
static int seq_len(unsigned char c)
{
    return c < 0x80 ? 1 : c >= 0xF0 ? 4 : c >= 0xE0 ? 3 : c >= 0xC0 ? 2 : 1;
}

/* Longest prefix of s, at most n bytes, that ends on a whole character. */
static size_t whole_chars(const char *s, size_t n)
{
    size_t i = 0;
    while (i < n && s[i]) {
        size_t k = seq_len((unsigned char)s[i]);
        if (i + k > n) break;
        i += k;
    }
    return i;
}

/* Makes the first (UTF-16 length) bytes of a marshalled string decode whole, for Mono's VBByRefStr copy-back. */
static void vb_safe(const char *cs)
{
    if (cs == NULL) return;
    char *s = (char *)cs;
    size_t units = 0, len = strlen(s);
    for (size_t i = 0; i < len; i += seq_len((unsigned char)s[i])) units += seq_len((unsigned char)s[i]) == 4 ? 2 : 1;
    if (units >= len) return;
    for (size_t i = whole_chars(s, units); i < units; i++) s[i] = 0;
}

typedef struct { char **v; int n; int cap; int bom; } lines_t;

static void lines_add(lines_t *l, char *s)
{
    if (l->n == l->cap) { l->cap = l->cap ? l->cap * 2 : 32; l->v = realloc(l->v, l->cap * sizeof(char *)); }
    l->v[l->n++] = s;
}

static void lines_free(lines_t *l)
{
    for (int i = 0; i < l->n; i++) free(l->v[i]);
    free(l->v);
    l->v = NULL; l->n = l->cap = 0;
}

/* Reads the file as lines without their line ends; returns 0 when it can't be opened. */
static int load_lines(const char *file, lines_t *l)
{
    memset(l, 0, sizeof *l);
    char *path = unix_path(file);
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return 0;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *buf = malloc(size + 1);
    size = (long)fread(buf, 1, size, f);
    fclose(f);
    buf[size] = 0;
    char *p = buf;
    if (size >= 3 && (unsigned char)p[0] == 0xEF && (unsigned char)p[1] == 0xBB && (unsigned char)p[2] == 0xBF) { l->bom = 1; p += 3; }
    while (*p) {
        char *e = p;
        while (*e && *e != '\n' && *e != '\r') e++;
        lines_add(l, strndup(p, e - p));
        if (*e == '\r' && e[1] == '\n') e += 2; else if (*e) e++;
        p = e;
    }
    free(buf);
    return 1;
}

static int save_lines(const char *file, lines_t *l)
{
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) return 0;
    if (l->bom) fputs("\xEF\xBB\xBF", f);
    for (int i = 0; i < l->n; i++) { fputs(l->v[i], f); fputs("\r\n", f); }
    return fclose(f) == 0;
}

/* Span [*b, *e) of s without surrounding blanks. */
static void trim_span(const char *s, const char **b, const char **e)
{
    while (*s == ' ' || *s == '\t') s++;
    const char *t = s + strlen(s);
    while (t > s && (t[-1] == ' ' || t[-1] == '\t')) t--;
    *b = s; *e = t;
}

/* Section name of a "[name]" line (malloc'd) or NULL. */
static char *section_of(const char *line)
{
    const char *b, *e;
    trim_span(line, &b, &e);
    if (b == e || *b != '[') return NULL;
    const char *c = memchr(b, ']', e - b);
    if (!c) return NULL;
    const char *nb = b + 1, *ne = c;
    while (nb < ne && (*nb == ' ' || *nb == '\t')) nb++;
    while (ne > nb && (ne[-1] == ' ' || ne[-1] == '\t')) ne--;
    return strndup(nb, ne - nb);
}

static int is_comment(const char *line)
{
    const char *b, *e;
    trim_span(line, &b, &e);
    return b == e || *b == ';';
}

/* Key of a "key=value" line (malloc'd) and where its value starts, or NULL. */
static char *key_of(const char *line, const char **value)
{
    char *s = section_of(line);
    if (s != NULL) { free(s); return NULL; }
    const char *eq = strchr(line, '=');
    if (eq == NULL || is_comment(line)) return NULL;
    const char *b, *e;
    trim_span(line, &b, &e);
    e = eq;
    while (e > b && (e[-1] == ' ' || e[-1] == '\t')) e--;
    if (value) *value = eq + 1;
    return strndup(b, e - b);
}

/* Index of the line of section name, -1 if absent. */
static int find_section(lines_t *l, const char *name)
{
    for (int i = 0; i < l->n; i++) {
        char *s = section_of(l->v[i]);
        int hit = s && strcasecmp(s, name) == 0;
        free(s);
        if (hit) return i;
    }
    return -1;
}

/* First line after the section's lines (the next section or the end). */
static int section_end(lines_t *l, int start)
{
    int i = start + 1;
    for (; i < l->n; i++) { char *s = section_of(l->v[i]); free(s); if (s) break; }
    return i;
}

/* Copies a list of strings ending in two nulls, truncated as Windows does; returns chars without the last null. */
typedef struct { char *buf; unsigned size; unsigned len; int full; } list_out_t;

static void list_put(list_out_t *o, const char *s, size_t n)
{
    if (o->full || o->size < 2) { o->full = 1; return; }
    if (o->len + n + 1 > o->size - 1) {
        size_t room = o->size - 1 - o->len;           /* keep space for the final null */
        if (room > 0) { memcpy(o->buf + o->len, s, room - 1); o->buf[o->len + whole_chars(s, room - 1)] = 0; o->len += room; }
        o->full = 1;
        return;
    }
    memcpy(o->buf + o->len, s, n);
    o->buf[o->len + n] = 0;
    o->len += n + 1;
}

static unsigned list_end(list_out_t *o)
{
    if (o->size == 0) return 0;
    if (o->size == 1) { o->buf[0] = 0; return 0; }
    if (o->len == 0) { o->buf[0] = 0; o->buf[1] = 0; return 0; }
    o->buf[o->len] = 0;
    return o->full ? o->size - 2 : o->len;
}

static unsigned copy_value(char *buf, unsigned size, const char *b, const char *e)
{
    if (size == 0) return 0;
    size_t n = e - b;
    if (n > size - 1) n = whole_chars(b, size - 1);
    memcpy(buf, b, n);
    buf[n] = 0;
    return (unsigned)n;
}

static unsigned get_string(const char *app, const char *key, const char *def,
                                  char *buf, unsigned size, const char *file)
{
    lines_t l;
    int loaded = load_lines(file, &l);
    if (app == NULL) {                     /* every section name */
        list_out_t o = { buf, size, 0, 0 };
        for (int i = 0; i < l.n; i++) { char *s = section_of(l.v[i]); if (s) { list_put(&o, s, strlen(s)); free(s); } }
        lines_free(&l);
        return list_end(&o);
    }
    int sec = loaded ? find_section(&l, app) : -1;
    if (key == NULL) {                     /* every key of the section */
        list_out_t o = { buf, size, 0, 0 };
        if (sec >= 0) {
            int end = section_end(&l, sec);
            for (int i = sec + 1; i < end; i++) { char *k = key_of(l.v[i], NULL); if (k) { list_put(&o, k, strlen(k)); free(k); } }
        }
        lines_free(&l);
        return list_end(&o);
    }
    if (sec >= 0) {
        int end = section_end(&l, sec);
        for (int i = sec + 1; i < end; i++) {
            const char *v;
            char *k = key_of(l.v[i], &v);
            int hit = k && strcasecmp(k, key) == 0;
            free(k);
            if (!hit) continue;
            const char *b, *e;
            trim_span(v, &b, &e);
            if (e - b >= 2 && (*b == '"' || *b == '\'') && e[-1] == *b) { b++; e--; }   /* quotes come off */
            unsigned r = copy_value(buf, size, b, e);
            lines_free(&l);
            return r;
        }
    }
    lines_free(&l);
    if (def == NULL) def = "";
    const char *e = def + strlen(def);
    while (e > def && e[-1] == ' ') e--;  /* trailing blanks of the default are dropped */
    return copy_value(buf, size, def, e);
}

static unsigned get_section(const char *app, char *buf, unsigned size, const char *file)
{
    lines_t l;
    list_out_t o = { buf, size, 0, 0 };
    if (app != NULL && load_lines(file, &l)) {
        int sec = find_section(&l, app);
        if (sec >= 0) {
            int end = section_end(&l, sec);
            for (int i = sec + 1; i < end; i++) {
                if (is_comment(l.v[i])) continue;
                const char *b, *e;
                trim_span(l.v[i], &b, &e);
                list_put(&o, b, e - b);
            }
        }
        lines_free(&l);
    }
    return list_end(&o);
}

static int write_string(const char *app, const char *key, const char *str, const char *file)
{
    if (app == NULL || file == NULL) return 0;
    lines_t l;
    if (!load_lines(file, &l)) {
        memset(&l, 0, sizeof l);
        if (key == NULL || str == NULL) return 1;          /* nothing to delete */
    }
    int sec = find_section(&l, app);
    if (key == NULL) {                                    /* delete the section */
        if (sec >= 0) {
            int end = section_end(&l, sec);
            for (int i = sec; i < end; i++) free(l.v[i]);
            memmove(l.v + sec, l.v + end, (l.n - end) * sizeof(char *));
            l.n -= end - sec;
        }
    } else if (sec < 0) {                                 /* new section at the end */
        if (str != NULL) {
            size_t n = strlen(app) + 3;
            char *h = malloc(n); snprintf(h, n, "[%s]", app);
            lines_add(&l, h);
            n = strlen(key) + strlen(str) + 2;
            char *kv = malloc(n); snprintf(kv, n, "%s=%s", key, str);
            lines_add(&l, kv);
        }
    } else {
        int end = section_end(&l, sec), found = -1, last = sec;
        for (int i = sec + 1; i < end; i++) {
            char *k = key_of(l.v[i], NULL);
            if (k) { last = i; if (found < 0 && strcasecmp(k, key) == 0) found = i; free(k); }
        }
        if (found >= 0 && str == NULL) {                  /* delete the key */
            free(l.v[found]);
            memmove(l.v + found, l.v + found + 1, (l.n - found - 1) * sizeof(char *));
            l.n--;
        } else if (str != NULL) {
            size_t n = strlen(key) + strlen(str) + 2;
            char *kv = malloc(n);
            if (found >= 0) {                             /* the key keeps its spelling */
                char *k = key_of(l.v[found], NULL);
                n = strlen(k) + strlen(str) + 2; kv = realloc(kv, n);
                snprintf(kv, n, "%s=%s", k, str);
                free(k); free(l.v[found]); l.v[found] = kv;
            } else {                                      /* after the section's last key */
                snprintf(kv, n, "%s=%s", key, str);
                lines_add(&l, NULL);
                memmove(l.v + last + 2, l.v + last + 1, (l.n - last - 2) * sizeof(char *));
                l.v[last + 1] = kv;
            }
        }
    }
    int ok = save_lines(file, &l);
    lines_free(&l);
    return ok;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                  char *buf, unsigned size, const char *file)
{
    unsigned r = get_string(app, key, def, buf, size, file);
    vb_safe(app); vb_safe(key); vb_safe(def); vb_safe(file);
    return r;
}

unsigned GetPrivateProfileSectionA(const char *app, char *buf, unsigned size, const char *file)
{
    unsigned r = get_section(app, buf, size, file);
    vb_safe(app); vb_safe(file);
    return r;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    int r = write_string(app, key, str, file);
    vb_safe(app); vb_safe(key); vb_safe(str); vb_safe(file);
    return r;
}

/* Whether another open descriptor (this process or another) refers to the file: Windows' default sharing
   then refuses a read-write open. */
static int held_elsewhere(dev_t dev, ino_t ino, int self_fd)
{
    DIR *procs = opendir("/proc");
    if (!procs) return 0;
    int held = 0;
    pid_t me = getpid();
    struct dirent *p;
    while (!held && (p = readdir(procs)) != NULL) {
        if (!isdigit((unsigned char)p->d_name[0])) continue;
        char dir[300];
        snprintf(dir, sizeof dir, "/proc/%s/fd", p->d_name);
        DIR *fds = opendir(dir);
        if (!fds) continue;
        struct dirent *d;
        while ((d = readdir(fds)) != NULL) {
            if (!isdigit((unsigned char)d->d_name[0])) continue;
            if (atoi(p->d_name) == me && atoi(d->d_name) == self_fd) continue;
            char fdpath[600];
            struct stat st;
            snprintf(fdpath, sizeof fdpath, "%s/%s", dir, d->d_name);
            if (stat(fdpath, &st) == 0 && st.st_dev == dev && st.st_ino == ino) { held = 1; break; }
        }
        closedir(fds);
    }
    closedir(procs);
    return held;
}

/* HFILE _lopen: OF_READ 0, OF_WRITE 1, OF_READWRITE 2; share bits 0x10-0x40. -1 (HFILE_ERROR) on failure. */
int _lopen(const char *name, int mode)
{
    char *path = unix_path(name);
    if (path == NULL) return -1;
    int acc = (mode & 3) == 1 ? O_WRONLY : (mode & 3) == 2 ? O_RDWR : O_RDONLY;
    int fd = open(path, acc);
    free(path);
    if (fd < 0) return -1;
    struct stat st;
    if (fstat(fd, &st) != 0 || S_ISDIR(st.st_mode) || held_elsewhere(st.st_dev, st.st_ino, fd)) { close(fd); return -1; }
    return fd;
}

int CloseHandle(long handle)
{
    if (handle < 0) return 0;
    return close((int)handle) == 0;
}
