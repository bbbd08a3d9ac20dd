/*
 * Stand-in for the kernel32.dll profile (INI file) functions that src/LorsaNor/INIFile.vb
 * declares. There is no kernel32.dll off Windows; App.config maps the DLL name to this library.
 * Section and key names match without regard to case, the spaces around names and values are
 * not part of them, and backslashes in a file path stand for '/'.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static unsigned int last_error = 0;

/* Copies the path with '\' turned into '/'. */
static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

/* Reads the whole file; NULL (and last_error 2) when it cannot be opened. */
static char *load(const char *path)
{
    char *name = unix_path(path), *buf = NULL;
    FILE *f = fopen(name, "rb");
    long n;
    free(name);
    if (!f) { last_error = 2; return NULL; }
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = calloc(1, n + 1);
    if (fread(buf, 1, n, f) != (size_t)n) n = 0;
    buf[n] = 0;
    fclose(f);
    last_error = 0;
    return buf;
}

/* Bounds of a line's text without the spaces around it. */
static void trim(const char **s, const char **e)
{
    while (*s < *e && isspace((unsigned char)**s)) (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1])) (*e)--;
}

static int same(const char *s, const char *e, const char *name)
{
    const char *ns = name, *ne = name + strlen(name);
    trim(&ns, &ne);
    return (e - s) == (ne - ns) && strncasecmp(s, ns, e - s) == 0;
}

/* Line kinds: 0 blank or comment, 1 section header (name in *a..*b), 2 entry (key in *a..*b,
   value in *c..*d; a line without '=' has an empty value). */
static int parse(const char *line, const char *end, const char **a, const char **b,
                 const char **c, const char **d)
{
    const char *s = line, *e = end, *eq;
    trim(&s, &e);
    if (s == e || *s == ';') return 0;
    if (*s == '[') {
        const char *close = memchr(s, ']', e - s);
        *a = s + 1; *b = close ? close : e;
        trim(a, b);
        return 1;
    }
    eq = memchr(s, '=', e - s);
    *a = s; *b = eq ? eq : e;
    trim(a, b);
    *c = eq ? eq + 1 : e; *d = e;
    trim(c, d);
    return 2;
}

#define FOR_EACH_LINE(buf, line, end) \
    for (line = buf; *line; line = *end ? end + 1 : end) \
        if ((end = strchr(line, '\n')) == NULL ? (end = line + strlen(line)) : end)

/* Finds the value of key in section; returns 1 and its bounds when present. */
static int lookup(const char *buf, const char *section, const char *key, const char **vs, const char **ve)
{
    const char *line, *end, *a, *b, *c, *d;
    int in = 0;
    FOR_EACH_LINE(buf, line, end) {
        int kind = parse(line, end, &a, &b, &c, &d);
        if (kind == 1) in = same(a, b, section);
        else if (kind == 2 && in && same(a, b, key)) { *vs = c; *ve = d; return 1; }
    }
    return 0;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *ret, unsigned int size, const char *file)
{
    char *buf = load(file);
    const char *vs = def ? def : "", *ve = vs + strlen(vs);
    unsigned int n;
    if (size == 0) { free(buf); return 0; }
    if (buf) lookup(buf, section, key, &vs, &ve);
    n = (unsigned int)(ve - vs);
    if (n > size - 1) n = size - 1;
    memcpy(ret, vs, n);
    ret[n] = 0;
    free(buf);
    return n;
}

unsigned int GetPrivateProfileSectionA(const char *section, char *ret, unsigned int size, const char *file)
{
    char *buf = load(file);
    const char *line, *end, *a, *b, *c, *d;
    unsigned int n = 0;
    int in = 0;
    if (size < 2) { free(buf); return 0; }
    if (buf) FOR_EACH_LINE(buf, line, end) {
        int kind = parse(line, end, &a, &b, &c, &d);
        if (kind == 1) in = same(a, b, section);
        else if (kind == 2 && in) {
            /* key=value, or the line as it is when it has no '='. */
            int full = (c != d || memchr(line, '=', end - line));
            unsigned int len = (unsigned int)(b - a) + (full ? 1 + (unsigned int)(d - c) : 0);
            char entry[len + 1];
            memcpy(entry, a, b - a);
            if (full) { entry[b - a] = '='; memcpy(entry + (b - a) + 1, c, d - c); }
            if (n + len + 2 > size) break;
            memcpy(ret + n, entry, len);
            n += len;
            ret[n++] = 0;
        }
    }
    ret[n] = 0;
    free(buf);
    return n;
}

unsigned int GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char *buf = load(file);
    const char *vs, *ve;
    int result = def;
    if (buf && lookup(buf, section, key, &vs, &ve)) {
        char value[ve - vs + 1];
        memcpy(value, vs, ve - vs);
        value[ve - vs] = 0;
        result = (int)strtol(value, NULL, 10);
    }
    free(buf);
    return (unsigned int)result;
}

/* Sets key=value in section, adding the key, the section and the file as needed. A null value
   removes the key, a null key the whole section. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char *buf, *name;
    const char *line, *end, *a, *b, *c, *d, *eol;
    int in = 0, found = 0, done = 0;
    FILE *f;
    if (!section && !key && !value) return 1;
    buf = load(file);
    if (!buf) buf = calloc(1, 1);
    eol = strchr(buf, '\r') ? "\r\n" : "\n";
    name = unix_path(file);
    f = fopen(name, "wb");
    free(name);
    if (!f) { free(buf); last_error = 5; return 0; }
    FOR_EACH_LINE(buf, line, end) {
        int kind = parse(line, end, &a, &b, &c, &d), skip = 0;
        if (kind == 1) {
            if (in && key && value && !done) { fprintf(f, "%s=%s%s", key, value, eol); done = 1; }
            in = same(a, b, section);
            found |= in;
            skip = in && !key;
        } else if (in) {
            skip = !key || (kind == 2 && same(a, b, key));
            if (skip && key && value && !done) { fprintf(f, "%s=%s%s", key, value, eol); done = 1; }
        }
        if (!skip) {
            fwrite(line, 1, end - line, f);
            if (*end) fputc('\n', f);
            else if (end > line && key && value && !done) fputs(eol, f);
        }
    }
    if (key && value && !done) {
        if (!found) fprintf(f, "[%s]%s", section, eol);
        fprintf(f, "%s=%s%s", key, value, eol);
    }
    fclose(f);
    free(buf);
    last_error = 0;
    return 1;
}

unsigned int GetLastError(void)
{
    return last_error;
}
