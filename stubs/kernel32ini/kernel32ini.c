/*
 * Stand-in for the two Windows kernel32 profile (INI file) functions that QUAVARIX's modUtility
 * declares with `Declare ... Lib "kernel32"`: GetPrivateProfileStringA and
 * WritePrivateProfileStringA. Mono on Linux has no kernel32; QUAVARIX.dll.config maps "kernel32"
 * to this library. It reads and writes real INI files ("[Section]" and "key=value" lines, names
 * matched without regard to case) with the Windows behaviour modUtility relies on: a missing
 * file, section or key gives the default; the result is cut to size-1 characters and NUL
 * terminated; a write creates the file or section when missing and replaces an existing key.
 * '\' in a file name is a path separator; a bare name is opened in the current directory.
 * Build: gcc -shared -fPIC -O2 -o libkernel32ini.so kernel32ini.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

#define MAXLINES 4096
#define MAXLINE 1024

static void unix_path(const char *file, char *path, size_t size)
{
    snprintf(path, size, "%s", file);
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
}

/* Copies s without its outer blanks into out. */
static void trimmed(const char *s, size_t n, char *out, size_t size)
{
    while (n > 0 && isspace((unsigned char)*s)) { s++; n--; }
    while (n > 0 && isspace((unsigned char)s[n - 1])) n--;
    if (n >= size) n = size - 1;
    memcpy(out, s, n);
    out[n] = '\0';
}

/* Section name of a "[name]" line, or 0. */
static int section_of(const char *line, char *name, size_t size)
{
    char t[MAXLINE];
    trimmed(line, strlen(line), t, sizeof t);
    char *close = strchr(t, ']');
    if (t[0] != '[' || !close) return 0;
    trimmed(t + 1, (size_t)(close - t - 1), name, size);
    return 1;
}

/* Key and value of a "key=value" line, or 0. */
static int entry_of(const char *line, char *key, char *value, size_t size)
{
    const char *eq = strchr(line, '=');
    if (!eq || line[0] == ';') return 0;
    trimmed(line, (size_t)(eq - line), key, size);
    trimmed(eq + 1, strlen(eq + 1), value, size);
    return 1;
}

/* Reads the file into lines (without line endings); returns the count, 0 when missing. */
static int read_lines(const char *path, char lines[][MAXLINE])
{
    FILE *f = fopen(path, "r");
    int n = 0;
    if (!f) return 0;
    while (n < MAXLINES && fgets(lines[n], MAXLINE, f)) {
        lines[n][strcspn(lines[n], "\r\n")] = '\0';
        n++;
    }
    fclose(f);
    return n;
}

static char (*lines)[MAXLINE];

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char path[MAXLINE], name[MAXLINE], k[MAXLINE], v[MAXLINE];
    const char *result = def ? def : "";
    int in_section = 0;
    if (!lines) lines = malloc(sizeof(char[MAXLINES][MAXLINE]));
    unix_path(file, path, sizeof path);
    int n = read_lines(path, lines);
    for (int i = 0; i < n; i++) {
        if (section_of(lines[i], name, sizeof name))
            in_section = strcasecmp(name, app) == 0;
        else if (in_section && entry_of(lines[i], k, v, sizeof k) && strcasecmp(k, key) == 0) {
            result = v;
            break;
        }
    }
    if (size <= 0) return 0;
    snprintf(buf, (size_t)size, "%s", result);
    return (int)strlen(buf);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char path[MAXLINE], name[MAXLINE], k[MAXLINE], v[MAXLINE];
    int in_section = 0, insert_at = -1, replace_at = -1;
    if (!lines) lines = malloc(sizeof(char[MAXLINES][MAXLINE]));
    unix_path(file, path, sizeof path);
    int n = read_lines(path, lines);
    for (int i = 0; i < n && replace_at < 0; i++) {
        if (section_of(lines[i], name, sizeof name)) {
            if (in_section) break;
            in_section = strcasecmp(name, app) == 0;
            if (in_section) insert_at = i + 1;
        } else if (in_section && entry_of(lines[i], k, v, sizeof k)) {
            if (strcasecmp(k, key) == 0) replace_at = i;
            else insert_at = i + 1;
        }
    }
    FILE *f = fopen(path, "w");
    if (!f) return 0;
    for (int i = 0; i < n; i++) {
        if (i == insert_at && replace_at < 0) fprintf(f, "%s=%s\n", key, value);
        if (i == replace_at) fprintf(f, "%s=%s\n", key, value);
        else fprintf(f, "%s\n", lines[i]);
    }
    if (insert_at == n && replace_at < 0) fprintf(f, "%s=%s\n", key, value);
    if (insert_at < 0) fprintf(f, "[%s]\n%s=%s\n", app, key, value);
    return fclose(f) == 0;
}
