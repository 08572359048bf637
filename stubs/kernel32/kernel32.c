/*
 * Stand-in for the two Windows INI entry points of kernel32 that KHData declares
 * (GetPrivateProfileStringA, WritePrivateProfileStringA), built as libkernel32.so so that Mono
 * finds it for Lib "kernel32". Paths may arrive with backslashes; they are read as slashes.
 * Section and key names match whatever their case.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

static char *read_file(const char *path)
{
    char *local = unix_path(path), *text = NULL;
    FILE *f = fopen(local, "rb");
    long n;
    free(local);
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(n + 1);
    n = (long)fread(text, 1, n, f);
    text[n] = '\0';
    fclose(f);
    return text;
}

/* Trims the blanks around [start, end) and reports the result through *s and *len. */
static void trim(const char *start, const char *end, const char **s, size_t *len)
{
    while (start < end && isspace((unsigned char)*start))
        start++;
    while (end > start && isspace((unsigned char)end[-1]))
        end--;
    *s = start;
    *len = (size_t)(end - start);
}

static int same(const char *s, size_t len, const char *name)
{
    return strlen(name) == len && strncasecmp(s, name, len) == 0;
}

/* One line of the file: the section it opens, or the key and value it holds. */
struct line {
    const char *start, *end, *name, *value;
    size_t name_len, value_len;
    int is_section;
};

static const char *next_line(const char *p, struct line *l)
{
    const char *eq, *close;
    l->start = p;
    l->end = p + strcspn(p, "\n");
    l->name = l->value = NULL;
    l->is_section = 0;
    trim(p, l->end, &l->name, &l->name_len);
    if (l->name_len > 0 && l->name[0] == '[' && (close = memchr(l->name, ']', l->name_len))) {
        l->is_section = 1;
        trim(l->name + 1, close, &l->name, &l->name_len);
    } else if ((eq = memchr(l->start, '=', (size_t)(l->end - l->start)))) {
        trim(l->start, eq, &l->name, &l->name_len);
        trim(eq + 1, l->end, &l->value, &l->value_len);
    } else {
        l->name_len = 0;
    }
    return *l->end ? l->end + 1 : l->end;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char *text = file ? read_file(file) : NULL;
    const char *p = text, *found = def ? def : "";
    size_t found_len = strlen(found);
    int in_section = 0, n;
    struct line l;

    while (p && *p) {
        p = next_line(p, &l);
        if (l.is_section)
            in_section = same(l.name, l.name_len, section);
        else if (in_section && l.value && same(l.name, l.name_len, key)) {
            found = l.value;
            found_len = l.value_len;
            break;
        }
    }
    if (size <= 0) {
        free(text);
        return 0;
    }
    n = found_len < (size_t)(size - 1) ? (int)found_len : size - 1;
    memcpy(buffer, found, (size_t)n);
    buffer[n] = '\0';
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *text = read_file(file), *local;
    const char *p, *insert = NULL, *replace_end = NULL;
    int in_section = 0, ok;
    struct line l;
    FILE *f;

    if (!section || !key)
        return 0;
    if (!value)
        value = "";
    if (!text)
        text = strdup("");
    for (p = text; *p && !replace_end;) {
        p = next_line(p, &l);
        if (l.is_section) {
            if (in_section)
                break;
            in_section = same(l.name, l.name_len, section);
            if (in_section)
                insert = p;
        } else if (in_section) {
            if (l.value && same(l.name, l.name_len, key)) {
                insert = l.start;
                replace_end = p;
            } else if (l.name_len > 0) {
                insert = p;
            }
        }
    }

    local = unix_path(file);
    f = fopen(local, "wb");
    free(local);
    if (!f) {
        free(text);
        return 0;
    }
    if (insert) {
        fwrite(text, 1, (size_t)(insert - text), f);
        if (insert > text && insert[-1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(replace_end ? replace_end : insert, f);
    } else {
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    ok = fclose(f) == 0;
    free(text);
    return ok;
}
