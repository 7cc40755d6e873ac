/*
 * kernel32ini.c - stands in for the two Windows kernel32 profile (INI file) functions that
 * QUAVARIX's modUtility declares with `Declare ... Lib "kernel32"`:
 *
 *   GetPrivateProfileStringA(app, key, default, buffer, size, file)
 *   WritePrivateProfileStringA(app, key, value, file)
 *
 * Mono on Linux has no kernel32; QUAVARIX.dll.config maps dll "kernel32" to this library
 * (libkernel32ini.so). Only what modUtility relies on is implemented:
 *
 *   - INI text: "[Section]" lines and "key=value" lines; section and key names match without
 *     regard to ASCII case; blanks around names and values are ignored; lines starting with ';'
 *     are comments. The first matching key in the first section that has it wins.
 *   - Get: a missing file, section or key gives the default (NULL counts as "", trailing blanks
 *     of the default are dropped). The text is copied into the buffer cut to size-1 characters
 *     and NUL terminated; the return value is the number of characters copied, NUL not counted.
 *     Text is bytes (Mono passes "ANSI" strings as UTF-8); a cut never splits a UTF-8 character,
 *     so it can be a byte or three shorter than size-1.
 *   - Write: creates the file if missing, appends "[Section]" at the end if the section is
 *     missing, replaces the value of an existing key, or adds "key=value" after the last
 *     non-blank line of the section. Every other line is kept as it was. The new file is
 *     written beside the old one and renamed over it, so a reader never sees half a file.
 *     Returns nonzero on success, 0 on failure.
 *   - File names: '\' is taken as a path separator ('/'); a name without a directory is
 *     opened relative to the current directory (Windows would use its Windows directory).
 *
 * Not implemented (modUtility never uses them): a NULL section or key in Get (enumeration);
 * a NULL key or value in Write (deleting a section or key) - Write then returns 0 and leaves
 * the file alone; stripping quotes around values; drive letters in paths.
 *
 * Build: gcc -shared -fPIC -O2 -o libkernel32ini.so kernel32ini.c
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#define EXPORT __attribute__((visibility("default")))

/* One lock for both calls: a Write is read-modify-write of the whole file. */
static pthread_mutex_t ini_lock = PTHREAD_MUTEX_INITIALIZER;

/* A span of bytes inside the file text (not NUL terminated). */
typedef struct {
    const char *p;
    size_t n;
} span;

/* One line of the file: [start, start+len) without its line ending; next = start of the following line. */
typedef struct {
    const char *start;
    size_t len;
    const char *next;
} line;

static int is_blank(char c) { return c == ' ' || c == '\t' || c == '\r' || c == '\n' || c == '\v' || c == '\f'; }

static span trim(const char *p, size_t n)
{
    while (n > 0 && is_blank(*p)) { p++; n--; }
    while (n > 0 && is_blank(p[n - 1])) n--;
    span s = { p, n };
    return s;
}

/* Case-insensitive (ASCII) comparison of a span with a C string, ignoring the string's outer blanks. */
static int span_equals(span s, const char *name)
{
    span t = trim(name, strlen(name));
    if (s.n != t.n) return 0;
    return strncasecmp(s.p, t.p, s.n) == 0;
}

/* Splits text at '\n'; returns 0 at the end. */
static int next_line(const char *text, size_t size, const char **pos, line *out)
{
    const char *end = text + size;
    if (*pos >= end) return 0;
    const char *p = *pos;
    const char *nl = memchr(p, '\n', (size_t)(end - p));
    out->start = p;
    if (nl) {
        out->len = (size_t)(nl - p);
        out->next = nl + 1;
    } else {
        out->len = (size_t)(end - p);
        out->next = end;
    }
    if (out->len > 0 && p[out->len - 1] == '\r') out->len--;
    *pos = out->next;
    return 1;
}

/* If the line is "[name]", stores the trimmed name and returns 1. */
static int section_header(const line *l, span *name)
{
    span t = trim(l->start, l->len);
    if (t.n < 2 || t.p[0] != '[') return 0;
    const char *close = memchr(t.p, ']', t.n);
    if (!close) return 0;
    *name = trim(t.p + 1, (size_t)(close - t.p - 1));
    return 1;
}

/* If the line is "key=value", stores the trimmed key and value and returns 1. */
static int key_line(const line *l, span *key, span *value)
{
    span t = trim(l->start, l->len);
    if (t.n == 0 || t.p[0] == ';') return 0;
    const char *eq = memchr(t.p, '=', t.n);
    if (!eq) return 0;
    *key = trim(t.p, (size_t)(eq - t.p));
    *value = trim(eq + 1, (size_t)(t.p + t.n - eq - 1));
    return 1;
}

/* Windows-style name to a Linux path: every '\' becomes '/'. Caller frees. */
static char *unix_path(const char *file)
{
    char *path = strdup(file);
    if (!path) return NULL;
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
    return path;
}

/* Reads the whole file. Returns 0 and *text = NULL if it does not exist, -1 on other errors. */
static int read_file(const char *path, char **text, size_t *size, mode_t *mode)
{
    *text = NULL;
    *size = 0;
    FILE *f = fopen(path, "rb");
    if (!f) return errno == ENOENT ? 0 : -1;
    struct stat st;
    if (mode && fstat(fileno(f), &st) == 0) *mode = st.st_mode & 07777;
    size_t cap = 4096, n = 0;
    char *buf = malloc(cap);
    if (!buf) { fclose(f); return -1; }
    for (;;) {
        if (n == cap) {
            char *bigger = realloc(buf, cap * 2);
            if (!bigger) { free(buf); fclose(f); return -1; }
            buf = bigger;
            cap *= 2;
        }
        size_t got = fread(buf + n, 1, cap - n, f);
        n += got;
        if (got == 0) break;
    }
    int failed = ferror(f);
    fclose(f);
    if (failed) { free(buf); return -1; }
    *text = buf;
    *size = n;
    return 0;
}

/* Finds the value of key in section; returns 1 if found. */
static int find_value(const char *text, size_t size, const char *app, const char *key, span *value)
{
    const char *pos = text;
    line l;
    int in_section = 0;
    span name, k, v;
    while (next_line(text, size, &pos, &l)) {
        if (section_header(&l, &name)) {
            in_section = span_equals(name, app);
        } else if (in_section && key_line(&l, &k, &v) && span_equals(k, key)) {
            *value = v;
            return 1;
        }
    }
    return 0;
}

static int copy_out(char *buf, int size, const char *src, size_t n)
{
    if (!buf || size <= 0) return 0;
    if (n > (size_t)(size - 1)) {
        n = (size_t)(size - 1);
        /* Mono's "ANSI" is UTF-8: never cut a character in two (a lone lead byte before the NUL
           makes Mono swallow the terminator into a wrong character when it copies the buffer back). */
        while (n > 0 && ((unsigned char)src[n] & 0xC0) == 0x80) n--;
    }
    memcpy(buf, src, n);
    buf[n] = '\0';
    return (int)n;
}

EXPORT int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                    char *buf, int size, const char *file)
{
    if (!buf || size <= 0) return 0;
    if (!app || !key || !file) {
        /* Enumeration (NULL section or key) is not supported. */
        buf[0] = '\0';
        return 0;
    }

    /* Default: NULL means "", trailing blanks are dropped. */
    const char *d = def ? def : "";
    size_t dn = strlen(d);
    while (dn > 0 && (d[dn - 1] == ' ' || d[dn - 1] == '\t')) dn--;

    char *path = unix_path(file);
    if (!path) return copy_out(buf, size, d, dn);

    pthread_mutex_lock(&ini_lock);
    char *text;
    size_t text_size;
    int result;
    span value;
    if (read_file(path, &text, &text_size, NULL) == 0 && text &&
        find_value(text, text_size, app, key, &value))
        result = copy_out(buf, size, value.p, value.n);
    else
        result = copy_out(buf, size, d, dn);
    pthread_mutex_unlock(&ini_lock);

    free(text);
    free(path);
    return result;
}

/* A growing output buffer. */
typedef struct {
    char *p;
    size_t n, cap;
    int failed;
} outbuf;

static void put(outbuf *o, const char *s, size_t n)
{
    if (o->failed) return;
    if (o->n + n > o->cap) {
        size_t cap = o->cap ? o->cap : 4096;
        while (cap < o->n + n) cap *= 2;
        char *bigger = realloc(o->p, cap);
        if (!bigger) { o->failed = 1; return; }
        o->p = bigger;
        o->cap = cap;
    }
    memcpy(o->p + o->n, s, n);
    o->n += n;
}

static void puts_(outbuf *o, const char *s) { put(o, s, strlen(s)); }

/* key=value plus line ending, with the caller's key and value without outer blanks. */
static void put_entry(outbuf *o, const char *key, const char *value, const char *eol)
{
    span k = trim(key, strlen(key));
    span v = trim(value, strlen(value));
    put(o, k.p, k.n);
    puts_(o, "=");
    put(o, v.p, v.n);
    puts_(o, eol);
}

/* Writes data to path through a temporary file in the same directory and a rename. */
static int replace_file(const char *path, const char *data, size_t n, mode_t mode, int had_file)
{
    size_t len = strlen(path);
    char *tmp = malloc(len + 16);
    if (!tmp) return 0;
    memcpy(tmp, path, len);
    memcpy(tmp + len, ".tmpXXXXXX", 11);
    int fd = mkstemp(tmp);
    if (fd < 0) { free(tmp); return 0; }
    if (!had_file) {
        /* A new file gets the usual permissions (0666 less the umask). */
        mode_t mask = umask(0);
        umask(mask);
        mode = 0666 & ~mask;
    }
    int ok = fchmod(fd, mode) == 0;
    size_t done = 0;
    while (ok && done < n) {
        ssize_t w = write(fd, data + done, n - done);
        if (w < 0) {
            if (errno == EINTR) continue;
            ok = 0;
        } else {
            done += (size_t)w;
        }
    }
    if (close(fd) != 0) ok = 0;
    if (ok && rename(tmp, path) != 0) ok = 0;
    if (!ok) unlink(tmp);
    free(tmp);
    return ok;
}

EXPORT int WritePrivateProfileStringA(const char *app, const char *key, const char *value,
                                      const char *file)
{
    /* Deleting a key or section (NULL key or value) is not supported. */
    if (!app || !key || !value || !file) return 0;

    char *path = unix_path(file);
    if (!path) return 0;

    pthread_mutex_lock(&ini_lock);
    char *text;
    size_t size;
    mode_t mode = 0644;
    int ok = 0;
    if (read_file(path, &text, &size, &mode) != 0) goto done;
    int had_file = text != NULL;

    /* Keep the file's own line ending style; a new file gets "\n". */
    const char *eol = (text && memmem(text, size, "\r\n", 2)) ? "\r\n" : "\n";

    outbuf o = { NULL, 0, 0, 0 };
    const char *pos = text;
    line l;
    span name, k, v;
    int in_section = 0, seen_section = 0, written = 0;
    const char *insert_after = NULL; /* end of the last non-blank line of the matching section */

    /* First pass: find the key, or where to add it. */
    while (text && next_line(text, size, &pos, &l)) {
        if (section_header(&l, &name)) {
            if (in_section) break; /* end of the first matching section */
            in_section = span_equals(name, app);
            if (in_section) {
                seen_section = 1;
                insert_after = l.next;
            }
        } else if (in_section) {
            if (key_line(&l, &k, &v) && span_equals(k, key)) {
                /* Replace this line, keep the rest. */
                put(&o, text, (size_t)(l.start - text));
                put_entry(&o, key, value, eol);
                put(&o, l.next, (size_t)(text + size - l.next));
                written = 1;
                break;
            }
            if (trim(l.start, l.len).n > 0) insert_after = l.next;
        }
    }

    if (!written && seen_section) {
        /* Add the key after the last non-blank line of the section. */
        put(&o, text, (size_t)(insert_after - text));
        if (insert_after > text && insert_after[-1] != '\n') puts_(&o, eol);
        put_entry(&o, key, value, eol);
        put(&o, insert_after, (size_t)(text + size - insert_after));
        written = 1;
    }

    if (!written) {
        /* Add the section at the end of the file. */
        if (text && size > 0) {
            put(&o, text, size);
            if (text[size - 1] != '\n') puts_(&o, eol);
            if (trim(text, size).n > 0) puts_(&o, eol); /* blank line between sections */
        }
        span a = trim(app, strlen(app));
        puts_(&o, "[");
        put(&o, a.p, a.n);
        puts_(&o, "]");
        puts_(&o, eol);
        put_entry(&o, key, value, eol);
    }

    if (!o.failed) {
        /* Through a symbolic link, replace the file it points to, not the link. */
        char *real = had_file ? realpath(path, NULL) : NULL;
        ok = replace_file(real ? real : path, o.p ? o.p : "", o.n, mode, had_file);
        free(real);
    }
    free(o.p);
    free(text);
done:
    pthread_mutex_unlock(&ini_lock);
    free(path);
    return ok;
}
