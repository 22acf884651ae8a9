/*
 * Stand-in for the two INI calls of kernel32 that 022 (LoginSettings, frmMain.INIRead / INIWrite)
 * declares: GetPrivateProfileStringW and WritePrivateProfileStringW. Linux has no kernel32; Mono maps
 * "kernel32" to this library through the <dllmap> in LoginSettings.exe.config.
 * Written from those callers as Mono calls them: Mono passes the String parameters of a VB "Declare"
 * (VBByRefStr) as UTF-8 char* even for "Declare Unicode", and copies the returned buffer back the same
 * way, so strings here are UTF-8. The file is read and written as UTF-8 text: "[section]" and
 * "key=value" lines, names matched without regard to case, comments (";") and other lines kept.
 *   GetPrivateProfileStringW: the key's value (trimmed, one pair of enclosing quotes removed) or the
 *     default, cut to fit nSize; a NULL section lists the section names, a NULL key the section's keys
 *     (each NUL-terminated, then one more NUL). Returns the characters copied (UTF-16 units, as the
 *     caller's string counts them).
 *   WritePrivateProfileStringW: sets key=value (adding the section and key when missing, creating the
 *     file when needed); a NULL value deletes the key, a NULL key deletes the section. Returns 0 on failure.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <stdint.h>
#include <ctype.h>

/* Copies UTF-8 text s (length len) to out at *pos, whole characters only, leaving room below max
   bytes; adds the characters' UTF-16 length to *units. */
static void put_text(char *out, size_t *pos, size_t max, const char *s, size_t len, size_t *units)
{
    size_t i = 0;
    while (i < len) {
        unsigned char b = (unsigned char)s[i];
        size_t n = b < 0x80 ? 1 : (b & 0xE0) == 0xC0 ? 2 : (b & 0xF0) == 0xE0 ? 3 : 4;
        if (i + n > len || *pos + n > max) break;
        memcpy(out + *pos, s + i, n);
        *pos += n;
        i += n;
        *units += n == 4 ? 2 : 1;
    }
}

/* The file as lines (without line ends). */
typedef struct { char **line; size_t count; } lines_t;

static void free_lines(lines_t *l)
{
    size_t i;
    for (i = 0; i < l->count; i++) free(l->line[i]);
    free(l->line);
    l->line = NULL;
    l->count = 0;
}

static int add_line(lines_t *l, const char *s, size_t len)
{
    char **grown = realloc(l->line, (l->count + 1) * sizeof(char *));
    if (!grown) return 0;
    l->line = grown;
    l->line[l->count] = malloc(len + 1);
    if (!l->line[l->count]) return 0;
    memcpy(l->line[l->count], s, len);
    l->line[l->count][len] = 0;
    l->count++;
    return 1;
}

/* Reads the file; a missing file gives no lines and 0. */
static int read_lines(const char *path, lines_t *l)
{
    FILE *f = fopen(path, "rb");
    char *data;
    long size;
    size_t start = 0, i;
    l->line = NULL;
    l->count = 0;
    if (!f) return 0;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    data = malloc(size > 0 ? (size_t)size : 1);
    if (!data) { fclose(f); return 0; }
    size = (long)fread(data, 1, (size_t)size, f);
    fclose(f);
    if (size >= 3 && (unsigned char)data[0] == 0xEF && (unsigned char)data[1] == 0xBB && (unsigned char)data[2] == 0xBF)
        start = 3;
    for (i = start; i < (size_t)size; i++) {
        if (data[i] == '\n') {
            size_t end = i;
            if (end > start && data[end - 1] == '\r') end--;
            add_line(l, data + start, end - start);
            start = i + 1;
        }
    }
    if (start < (size_t)size) add_line(l, data + start, (size_t)size - start);
    free(data);
    return 1;
}

static int write_lines(const char *path, const lines_t *l)
{
    size_t i;
    FILE *f = fopen(path, "wb");
    if (!f) return 0;
    for (i = 0; i < l->count; i++) {
        fputs(l->line[i], f);
        fputs("\r\n", f);
    }
    return fclose(f) == 0;
}

/* Trimmed span of s[from, to). */
static void trim(const char *s, size_t *from, size_t *to)
{
    while (*from < *to && isspace((unsigned char)s[*from])) (*from)++;
    while (*to > *from && isspace((unsigned char)s[*to - 1])) (*to)--;
}

/* If the line is "[name]", its name span; else 0. */
static int section_of(const char *line, size_t *from, size_t *to)
{
    size_t a = 0, b = strlen(line);
    const char *close;
    trim(line, &a, &b);
    if (a >= b || line[a] != '[') return 0;
    close = memchr(line + a, ']', b - a);
    if (!close) return 0;
    *from = a + 1;
    *to = (size_t)(close - line);
    trim(line, from, to);
    return 1;
}

/* If the line is "key=value", the key span and the value start; else 0. */
static int key_of(const char *line, size_t *from, size_t *to, size_t *value)
{
    size_t a = 0, b;
    const char *eq = strchr(line, '=');
    if (!eq) return 0;
    while (line[a] && isspace((unsigned char)line[a])) a++;
    if (line[a] == ';' || line[a] == '[') return 0;
    b = (size_t)(eq - line);
    *from = a;
    *to = b;
    trim(line, from, to);
    *value = b + 1;
    return 1;
}

static int same(const char *s, size_t from, size_t to, const char *name)
{
    size_t n = strlen(name);
    return to - from == n && strncasecmp(s + from, name, n) == 0;
}

/* Index of the section's header line, or -1. */
static long find_section(const lines_t *l, const char *section)
{
    size_t i, a, b;
    for (i = 0; i < l->count; i++)
        if (section_of(l->line[i], &a, &b) && same(l->line[i], a, b, section)) return (long)i;
    return -1;
}

/* End (exclusive) of the section that starts at header. */
static size_t section_end(const lines_t *l, long header)
{
    size_t i, a, b;
    for (i = (size_t)header + 1; i < l->count; i++)
        if (section_of(l->line[i], &a, &b)) return i;
    return l->count;
}

static long find_key(const lines_t *l, long header, const char *key)
{
    size_t i, a, b, v, end = section_end(l, header);
    for (i = (size_t)header + 1; i < end; i++)
        if (key_of(l->line[i], &a, &b, &v) && same(l->line[i], a, b, key)) return (long)i;
    return -1;
}

int GetPrivateProfileStringW(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                             char *lpReturnedString, uint32_t nSize, const char *lpFileName)
{
    lines_t l;
    size_t pos = 0, units = 0, i, a, b, v;
    long header, at;

    if (!lpReturnedString || nSize == 0) return 0;
    read_lines(lpFileName ? lpFileName : "", &l);

    if (!lpAppName || !lpKeyName) {
        /* Section names, or the section's key names: each NUL-terminated, then one more NUL. */
        size_t max = nSize >= 2 ? nSize - 2 : 0, first = 0, last = l.count;
        if (lpAppName) {
            header = find_section(&l, lpAppName);
            first = (size_t)(header + 1);
            last = header >= 0 ? section_end(&l, header) : 0;
        }
        for (i = first; i < last; i++) {
            int hit = lpAppName ? key_of(l.line[i], &a, &b, &v) : section_of(l.line[i], &a, &b);
            if (hit && pos + 1 < max) {
                put_text(lpReturnedString, &pos, max - 1, l.line[i] + a, b - a, &units);
                lpReturnedString[pos++] = 0;
                units++;
            }
        }
        /* pos <= nSize - 2 here: the closing NUL (and a second one for an empty list) fit. */
        lpReturnedString[pos] = 0;
        if (pos + 1 < nSize) lpReturnedString[pos + 1] = 0;
    } else {
        header = find_section(&l, lpAppName);
        at = header >= 0 ? find_key(&l, header, lpKeyName) : -1;
        if (at >= 0) {
            const char *line = l.line[at];
            key_of(line, &a, &b, &v);
            a = v;
            b = strlen(line);
            trim(line, &a, &b);
            if (b - a >= 2 && ((line[a] == '"' && line[b - 1] == '"') || (line[a] == '\'' && line[b - 1] == '\''))) { a++; b--; }
            put_text(lpReturnedString, &pos, nSize - 1, line + a, b - a, &units);
        } else if (lpDefault) {
            size_t end = strlen(lpDefault);
            while (end > 0 && lpDefault[end - 1] == ' ') end--;
            put_text(lpReturnedString, &pos, nSize - 1, lpDefault, end, &units);
        }
        lpReturnedString[pos] = 0;
    }
    free_lines(&l);
    return (int)units;
}

int WritePrivateProfileStringW(const char *lpAppName, const char *lpKeyName, const char *lpString,
                               const char *lpFileName)
{
    lines_t l;
    char **grown;
    long header, at;
    int ok = 0;

    if (!lpFileName || !lpAppName) return 0;
    read_lines(lpFileName, &l);
    header = find_section(&l, lpAppName);
    if (!lpKeyName) {
        /* Delete the whole section. */
        if (header >= 0) {
            size_t end = section_end(&l, header), i, n = end - (size_t)header;
            for (i = (size_t)header; i < end; i++) free(l.line[i]);
            memmove(l.line + header, l.line + end, (l.count - end) * sizeof(char *));
            l.count -= n;
        }
        ok = write_lines(lpFileName, &l);
    } else {
        at = header >= 0 ? find_key(&l, header, lpKeyName) : -1;
        if (!lpString) {
            /* Delete the key. */
            if (at >= 0) {
                free(l.line[at]);
                memmove(l.line + at, l.line + at + 1, (l.count - (size_t)at - 1) * sizeof(char *));
                l.count--;
            }
            ok = write_lines(lpFileName, &l);
        } else {
            size_t len = strlen(lpKeyName) + strlen(lpString) + 2;
            char *entry = malloc(len);
            if (!entry) goto done;
            snprintf(entry, len, "%s=%s", lpKeyName, lpString);
            if (at >= 0) {
                free(l.line[at]);
                l.line[at] = entry;
            } else {
                size_t insert;
                if (header < 0) {
                    size_t hlen = strlen(lpAppName) + 3;
                    char *h = malloc(hlen);
                    if (!h) { free(entry); goto done; }
                    snprintf(h, hlen, "[%s]", lpAppName);
                    add_line(&l, h, strlen(h));
                    free(h);
                    header = (long)l.count - 1;
                }
                /* After the section's last non-blank line. */
                insert = section_end(&l, header);
                while (insert > (size_t)header + 1 && l.line[insert - 1][strspn(l.line[insert - 1], " \t")] == 0) insert--;
                grown = realloc(l.line, (l.count + 1) * sizeof(char *));
                if (!grown) { free(entry); goto done; }
                l.line = grown;
                memmove(l.line + insert + 1, l.line + insert, (l.count - insert) * sizeof(char *));
                l.line[insert] = entry;
                l.count++;
            }
            ok = write_lines(lpFileName, &l);
        }
    }
done:
    free_lines(&l);
    return ok;
}
