/*
 * Stand-in for the two ini entry points of Windows' kernel32.dll that the program calls
 * (GetPrivateProfileStringW, WritePrivateProfileStringW), for Linux under Mono.
 * Built by .ci/run as libkernel32.so beside ZalriLio.exe; Mono loads it for Lib "kernel32".
 * Mono hands the Declare strings over as UTF-8 char* buffers (in and out), so the file is
 * read and written as UTF-8 and the counts returned are characters, as Windows counts them.
 * Section and key names match without regard to case; other lines of the file are kept.
 * Backslashes in the file's path are taken as '/', and a bare file name lies in the Windows
 * folder ($WinDir), as on Windows.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **v; int n; } lines_t;

/* The file's path on this system, to be freed. */
static char *ini_path(const char *file)
{
    const char *dir = getenv("WinDir");
    char *p = malloc(strlen(file) + (dir ? strlen(dir) : 0) + 2);
    if (dir && !strchr(file, '/') && !strchr(file, '\\'))
        sprintf(p, "%s/%s", dir, file);
    else
        strcpy(p, file);
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static void lines_load(const char *file, lines_t *l)
{
    char *path = ini_path(file);
    FILE *f = fopen(path, "rb");
    char *buf = NULL;
    size_t cap = 0;
    ssize_t len;
    l->v = NULL;
    l->n = 0;
    free(path);
    if (!f) return;
    while ((len = getline(&buf, &cap, f)) >= 0) {
        while (len > 0 && (buf[len - 1] == '\n' || buf[len - 1] == '\r')) buf[--len] = 0;
        l->v = realloc(l->v, sizeof(char *) * (l->n + 1));
        l->v[l->n] = strdup(l->n == 0 && strncmp(buf, "\xEF\xBB\xBF", 3) == 0 ? buf + 3 : buf);
        l->n++;
    }
    free(buf);
    fclose(f);
}

static void lines_free(lines_t *l)
{
    for (int i = 0; i < l->n; i++) free(l->v[i]);
    free(l->v);
}

/* Trims the blanks around s in place and returns its start. */
static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* True when line is "[section]". */
static int is_section(const char *line, const char *section)
{
    char *c = strdup(line), *t = trim(c), *e;
    int r = 0;
    if (*t == '[' && (e = strchr(t, ']')) != NULL) {
        *e = 0;
        r = section == NULL || strcasecmp(trim(t + 1), section) == 0;
    }
    free(c);
    return r;
}

/* When line is "key=value", returns the value (a pointer into line), else NULL. */
static const char *key_value(const char *line, const char *key)
{
    const char *eq = strchr(line, '=');
    size_t kl;
    const char *s = line;
    if (!eq) return NULL;
    while (isspace((unsigned char)*s)) s++;
    kl = (size_t)(eq - s);
    while (kl > 0 && isspace((unsigned char)s[kl - 1])) kl--;
    if (kl != strlen(key) || strncasecmp(s, key, kl) != 0) return NULL;
    return eq + 1;
}

/* Line index of the section header, or -1; *end is the index after its last line. */
static int find_section(lines_t *l, const char *section, int *end)
{
    for (int i = 0; i < l->n; i++) {
        if (is_section(l->v[i], section)) {
            int j = i + 1;
            while (j < l->n && !is_section(l->v[j], NULL)) j++;
            *end = j;
            return i;
        }
    }
    return -1;
}

static int utf8_chars(const char *s, size_t bytes)
{
    int n = 0;
    for (size_t i = 0; i < bytes; i++)
        if (((unsigned char)s[i] & 0xC0) != 0x80) n++;
    return n;
}

int GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    lines_t l;
    int end = 0, sec;
    char *value = NULL, *v;
    size_t len;
    if (ret == NULL || size <= 0 || file == NULL) return 0;
    lines_load(file, &l);
    sec = section && key ? find_section(&l, section, &end) : -1;
    for (int i = sec + 1; sec >= 0 && i < end && !value; i++) {
        const char *kv = key_value(l.v[i], key);
        if (kv) value = strdup(kv);
    }
    lines_free(&l);
    if (!value) value = strdup(def ? def : "");
    v = trim(value);
    len = strlen(v);
    if (len >= 2 && (v[0] == '"' || v[0] == '\'') && v[len - 1] == v[0]) {
        v[--len] = 0;
        v++;
        len--;
    }
    if (len > (size_t)size - 1) {
        len = (size_t)size - 1;
        while (len > 0 && ((unsigned char)v[len] & 0xC0) == 0x80) len--;
    }
    memcpy(ret, v, len);
    ret[len] = 0;
    free(value);
    return utf8_chars(ret, len);
}

int WritePrivateProfileStringW(const char *section, const char *key, const char *value,
                               const char *file)
{
    lines_t l;
    int end = 0, sec, found = -1;
    FILE *f;
    char *line = NULL, *path;
    if (section == NULL || file == NULL) return 0;
    lines_load(file, &l);
    sec = find_section(&l, section, &end);
    for (int i = sec + 1; sec >= 0 && key && i < end && found < 0; i++)
        if (key_value(l.v[i], key)) found = i;
    if (key && value) {
        line = malloc(strlen(key) + strlen(value) + 2);
        sprintf(line, "%s=%s", key, value);
    }
    path = ini_path(file);
    f = fopen(path, "wb");
    free(path);
    if (!f) {
        lines_free(&l);
        free(line);
        return 0;
    }
    for (int i = 0; i < l.n; i++) {
        if (key == NULL && sec >= 0 && i >= sec && i < end) continue;   /* section deleted */
        if (i == found) {
            if (line) fprintf(f, "%s\r\n", line);                      /* Nothing deletes the key */
            continue;
        }
        fprintf(f, "%s\r\n", l.v[i]);
        if (line && found < 0 && sec >= 0 && i == end - 1) {
            fprintf(f, "%s\r\n", line);
            found = i;
        }
    }
    if (line && sec < 0) fprintf(f, "[%s]\r\n%s\r\n", section, line);
    fclose(f);
    lines_free(&l);
    free(line);
    return 1;
}
