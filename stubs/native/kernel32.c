/*
 * Stand-in for the two INI profile functions of Windows' kernel32.dll that Ralvaria.Forms' cINI
 * calls: GetPrivateProfileStringA and WritePrivateProfileStringA. Built as libkernel32.so beside
 * RalvariaForms.dll, where Mono finds it for "kernel32".
 *
 * Sections and keys match without regard to case. Text is passed as UTF-8 by Mono, and counts are
 * in characters, so a value cut to the buffer is never cut inside a character.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct {
    char **lines;
    int count;
} Lines;

/* Windows paths may use backslashes. */
static char *unix_path(const char *file)
{
    char *path = strdup(file), *p;
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    return path;
}

static Lines read_lines(const char *file)
{
    Lines l = {NULL, 0};
    char *path = unix_path(file);
    FILE *f = fopen(path, "rb");
    char *line = NULL;
    size_t cap = 0;
    ssize_t len;
    free(path);
    if (!f)
        return l;
    while ((len = getline(&line, &cap, f)) >= 0) {
        while (len > 0 && (line[len - 1] == '\n' || line[len - 1] == '\r'))
            line[--len] = '\0';
        l.lines = realloc(l.lines, (l.count + 1) * sizeof(char *));
        l.lines[l.count++] = strdup(line);
    }
    free(line);
    fclose(f);
    return l;
}

static void free_lines(Lines *l)
{
    int i;
    for (i = 0; i < l->count; i++)
        free(l->lines[i]);
    free(l->lines);
}

/* Copies s without its leading and trailing blanks into a new string. */
static char *trimmed(const char *s, size_t len)
{
    char *out;
    while (len > 0 && isspace((unsigned char)*s)) {
        s++;
        len--;
    }
    while (len > 0 && isspace((unsigned char)s[len - 1]))
        len--;
    out = malloc(len + 1);
    memcpy(out, s, len);
    out[len] = '\0';
    return out;
}

/* The section name of a "[name]" line, or NULL for any other line. */
static char *section_of(const char *line)
{
    const char *start = line, *end;
    while (isspace((unsigned char)*start))
        start++;
    if (*start != '[' || !(end = strchr(start, ']')))
        return NULL;
    return trimmed(start + 1, end - start - 1);
}

/* The key of a "key=value" line, or NULL for any other line; *value points after the '='. */
static char *key_of(const char *line, const char **value)
{
    const char *eq = strchr(line, '=');
    char *key;
    if (!eq || *line == ';' || section_of(line))
        return NULL;
    key = trimmed(line, eq - line);
    *value = eq + 1;
    return key;
}

static int same(const char *a, const char *b)
{
    return strcasecmp(a, b) == 0;
}

/* The line of the section header, or -1. */
static int find_section(const Lines *l, const char *section)
{
    int i;
    for (i = 0; i < l->count; i++) {
        char *name = section_of(l->lines[i]);
        int found = name && same(name, section);
        free(name);
        if (found)
            return i;
    }
    return -1;
}

/* The line after the last line of the section that starts at line 'head'. */
static int section_end(const Lines *l, int head)
{
    int i;
    for (i = head + 1; i < l->count; i++) {
        char *name = section_of(l->lines[i]);
        free(name);
        if (name)
            break;
    }
    return i;
}

static int find_key(const Lines *l, int head, const char *key)
{
    int i, end = section_end(l, head);
    for (i = head + 1; i < end; i++) {
        const char *value;
        char *name = key_of(l->lines[i], &value);
        int found = name && same(name, key);
        free(name);
        if (found)
            return i;
    }
    return -1;
}

static int utf8_chars(const char *s, size_t len)
{
    int n = 0;
    size_t i;
    for (i = 0; i < len; i++)
        if (((unsigned char)s[i] & 0xC0) != 0x80)
            n++;
    return n;
}

/* How many bytes of s make at most max characters. */
static size_t utf8_prefix(const char *s, int max)
{
    size_t i = 0;
    int n = 0;
    while (s[i]) {
        if (((unsigned char)s[i] & 0xC0) != 0x80 && n++ == max)
            break;
        i++;
    }
    return i;
}

/* Appends a NUL-ended name to a list of names; returns 0 when it no longer fits. */
static int add_name(char *out, size_t size, size_t *used, const char *name)
{
    size_t len = strlen(name);
    if (*used + len + 2 > size)
        return 0;
    memcpy(out + *used, name, len + 1);
    *used += len + 1;
    return 1;
}

/* Ends a list of names with one more NUL; a list cut short ends at size - 2 as on Windows. */
static unsigned int end_list(char *out, unsigned int size, size_t used, int complete)
{
    if (size < 2) {
        if (size)
            out[0] = '\0';
        return 0;
    }
    if (!complete) {
        used = size - 1;
        out[size - 2] = '\0';
    }
    out[used] = '\0';
    return utf8_chars(out, used);
}

/* The section names of all lines, or the keys of lines from..to, each ended by a NUL. */
static unsigned int list_names(const Lines *l, int from, int to, int sections, char *out, unsigned int size)
{
    size_t used = 0;
    int complete = 1, i;
    for (i = from; i < to && complete; i++) {
        const char *value;
        char *name = sections ? section_of(l->lines[i]) : key_of(l->lines[i], &value);
        if (name)
            complete = add_name(out, size, &used, name);
        free(name);
    }
    return end_list(out, size, used, complete);
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *out, unsigned int size, const char *file)
{
    Lines l = read_lines(file);
    size_t used;
    int i, head;
    unsigned int result;
    const char *value = def ? def : "";
    char *found = NULL;

    if (!out || !size) {
        free_lines(&l);
        return 0;
    }
    head = section ? find_section(&l, section) : -1;
    if (!section || !key) {
        if (!section)
            result = list_names(&l, 0, l.count, 1, out, size);
        else if (head >= 0)
            result = list_names(&l, head + 1, section_end(&l, head), 0, out, size);
        else
            result = end_list(out, size, 0, 1);
        free_lines(&l);
        return result;
    }
    if (head >= 0 && (i = find_key(&l, head, key)) >= 0) {
        char *name = key_of(l.lines[i], &value);
        size_t len;
        free(name);
        found = trimmed(value, strlen(value));
        len = strlen(found);
        /* A value in matching quotation marks loses them. */
        if (len >= 2 && (found[0] == '"' || found[0] == '\'') && found[len - 1] == found[0]) {
            memmove(found, found + 1, len - 2);
            found[len - 2] = '\0';
        }
        value = found;
    }
    used = utf8_prefix(value, size - 1);
    memcpy(out, value, used);
    out[used] = '\0';
    free(found);
    free_lines(&l);
    return utf8_chars(out, used);
}

static int write_lines(const char *file, const Lines *l)
{
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    int i;
    free(path);
    if (!f)
        return 0;
    for (i = 0; i < l->count; i++)
        if (l->lines[i])
            fprintf(f, "%s\r\n", l->lines[i]);
    return fclose(f) == 0;
}

static void insert_line(Lines *l, int at, char *line)
{
    l->lines = realloc(l->lines, (l->count + 1) * sizeof(char *));
    memmove(l->lines + at + 1, l->lines + at, (l->count - at) * sizeof(char *));
    l->lines[at] = line;
    l->count++;
}

/* A NULL key deletes the section, a NULL value deletes the key; otherwise the value is set. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    Lines l = read_lines(file);
    int head, i, ok;

    if (!section) {
        free_lines(&l);
        return 0;
    }
    head = find_section(&l, section);
    if (!key) {
        if (head >= 0) {
            int end = section_end(&l, head);
            for (i = head; i < end; i++) {
                free(l.lines[i]);
                l.lines[i] = NULL;
            }
        }
    } else if (!value) {
        if (head >= 0 && (i = find_key(&l, head, key)) >= 0) {
            free(l.lines[i]);
            l.lines[i] = NULL;
        }
    } else {
        char *line = malloc(strlen(key) + strlen(value) + 2);
        sprintf(line, "%s=%s", key, value);
        if (head < 0) {
            char *header = malloc(strlen(section) + 3);
            sprintf(header, "[%s]", section);
            insert_line(&l, l.count, header);
            insert_line(&l, l.count, line);
        } else if ((i = find_key(&l, head, key)) >= 0) {
            free(l.lines[i]);
            l.lines[i] = line;
        } else {
            /* After the section's last key, before any blank lines that close it. */
            int end = section_end(&l, head);
            while (end > head + 1 && (!l.lines[end - 1] || !*l.lines[end - 1]))
                end--;
            insert_line(&l, end, line);
        }
    }
    ok = write_lines(file, &l);
    free_lines(&l);
    return ok;
}
