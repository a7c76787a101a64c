/*
 * Stand-in for the four kernel32.dll calls that DScovery makes, for Linux under Mono:
 * GetPrivateProfileStringA, GetPrivateProfileIntA and WritePrivateProfileStringA read and write
 * an INI file as Windows does, and GetShortPathName gives a path back as it is (what Windows
 * gives on a volume without 8.3 names). Mono maps kernel32.dll to the symbols already in the
 * process, so this library is given in LD_PRELOAD. Strings are ANSI/UTF-8; file names come with
 * the program's backslashes, which are turned into slashes.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

static char *unix_path(const char *name)
{
    char *path = strdup(name), *c;
    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    return path;
}

/* The whole file as one string, or an empty one when there is no file. */
static char *read_file(const char *name)
{
    char *path = unix_path(name), *text;
    FILE *f = fopen(path, "rb");
    long len = 0;
    free(path);
    if (f && fseek(f, 0, SEEK_END) == 0)
        len = ftell(f);
    text = calloc(1, len + 1);
    if (f) {
        rewind(f);
        len = (long)fread(text, 1, len, f);
        text[len] = 0;
        fclose(f);
    }
    return text;
}

/* Cuts the blanks off both ends of [*s, *e). */
static void trim(const char **s, const char **e)
{
    while (*s < *e && isspace((unsigned char)**s))
        (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1]))
        (*e)--;
}

static int same(const char *s, const char *e, const char *name)
{
    return (size_t)(e - s) == strlen(name) && strncasecmp(s, name, e - s) == 0;
}

/* For a line "[name]": 1 if name is section (any case), 0 if another section, -1 if no header. */
static int section_line(const char *s, const char *e, const char *section)
{
    const char *close;
    trim(&s, &e);
    if (s == e || *s != '[')
        return -1;
    close = memchr(s, ']', e - s);
    if (!close)
        return -1;
    s++;
    trim(&s, &close);
    return same(s, close, section);
}

/* For a line "key = value" whose key is key (any case): 1, and the value's bounds. */
static int key_line(const char *s, const char *e, const char *key, const char **vs, const char **ve)
{
    const char *eq = memchr(s, '=', e - s);
    const char *ks = s, *ke = eq;
    if (!eq)
        return 0;
    trim(&ks, &ke);
    if (!same(ks, ke, key))
        return 0;
    *vs = eq + 1;
    *ve = e;
    trim(vs, ve);
    return 1;
}

/* The value of key in section, or NULL. */
static char *lookup(const char *file, const char *section, const char *key)
{
    char *text = read_file(file), *value = NULL;
    const char *s = text, *e, *vs, *ve;
    int inside = 0, header;
    while (*s && !value) {
        e = s + strcspn(s, "\r\n");
        header = section_line(s, e, section);
        if (header >= 0)
            inside = header;
        else if (inside && key_line(s, e, key, &vs, &ve)) {
            if (ve - vs >= 2 && (*vs == '"' || *vs == '\'') && ve[-1] == *vs) {
                vs++;
                ve--;
            }
            value = strndup(vs, ve - vs);
        }
        s = e + strspn(e, "\r\n");
    }
    free(text);
    return value;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buffer,
                             unsigned int size, const char *file)
{
    char *value = section && key ? lookup(file, section, key) : NULL;
    const char *from = value ? value : def ? def : "";
    size_t n = strlen(from);
    if (!value)
        while (n > 0 && from[n - 1] == ' ')
            n--;
    if (size == 0) {
        free(value);
        return 0;
    }
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, from, n);
    buffer[n] = 0;
    free(value);
    return (int)n;
}

unsigned int GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char *value = lookup(file, section, key);
    int n = value ? (int)strtol(value, NULL, 10) : def;
    free(value);
    return (unsigned int)n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char *text, *path;
    const char *s, *e, *vs, *ve, *replace = NULL, *insert = NULL;
    int inside = 0, header, found = 0;
    FILE *f;
    /* With no section, as IniFile.Flush calls it, there is nothing cached to flush. */
    if (!section)
        return 1;
    if (!key || !value)
        return 0;
    text = read_file(file);
    for (s = text; *s && !replace; s = e + strspn(e, "\r\n")) {
        e = s + strcspn(s, "\r\n");
        header = section_line(s, e, section);
        if (header >= 0) {
            inside = header;
            found |= header;
        } else if (inside && key_line(s, e, key, &vs, &ve))
            replace = s;
        if (inside && s != e)
            insert = e + (e[0] == '\r' && e[1] == '\n' ? 2 : *e ? 1 : 0);
    }
    path = unix_path(file);
    f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    if (replace) {
        fwrite(text, 1, replace - text, f);
        fprintf(f, "%s=%s", key, value);
        fputs(replace + strcspn(replace, "\r\n"), f);
    } else if (found) {
        fwrite(text, 1, insert - text, f);
        if (insert > text && insert[-1] != '\n' && insert[-1] != '\r')
            fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(insert, f);
    } else {
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    fclose(f);
    free(text);
    return 1;
}

unsigned int GetShortPathName(const char *longPath, char *shortPath, unsigned int size)
{
    char *path = unix_path(longPath);
    struct stat st;
    size_t n = strlen(longPath);
    int exists = stat(path, &st) == 0;
    free(path);
    if (!exists)
        return 0;
    if (n >= size)
        return (unsigned int)n + 1;
    memcpy(shortPath, longPath, n + 1);
    return (unsigned int)n;
}
