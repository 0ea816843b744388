/* Stand-in for the two INI-file calls of Windows' kernel32.dll that Remote imports. Built as
 * libkernel32.so beside Remote.exe, where Mono looks for "kernel32". Strings come as UTF-8;
 * backslashes in the path are taken as folder separators. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

static char *read_all(const char *path)
{
    char *p = unix_path(path), *buf;
    FILE *f = fopen(p, "rb");
    long n = 0;
    free(p);
    if (f && fseek(f, 0, SEEK_END) == 0 && (n = ftell(f)) >= 0)
        rewind(f);
    buf = calloc(1, n + 2);
    if (f) {
        n = fread(buf, 1, n, f);
        buf[n] = 0;
        fclose(f);
    }
    return buf;
}

static char *trim(char *s)
{
    char *e;
    while (*s == ' ' || *s == '\t')
        s++;
    e = s + strlen(s);
    while (e > s && (e[-1] == ' ' || e[-1] == '\t' || e[-1] == '\r' || e[-1] == '\n'))
        *--e = 0;
    return s;
}

/* Finds key in section: returns the offset of its line and of the end of that line, or the offset
 * where a new line for the key belongs (*found 0; *has_section 0 when the section is missing). */
static void find(const char *text, const char *section, const char *key,
                 long *start, long *end, int *found, int *has_section)
{
    const char *line = text;
    int in = 0;
    *found = 0;
    *has_section = 0;
    *start = *end = strlen(text);
    while (*line) {
        const char *next = strchr(line, '\n');
        long len = next ? next - line + 1 : (long)strlen(line);
        char *copy = strndup(line, len), *t = trim(copy);
        if (*t == '[') {
            char *close = strchr(t, ']');
            if (in) {
                free(copy);
                return;
            }
            if (close) {
                *close = 0;
                in = strcasecmp(t + 1, section) == 0;
                *has_section |= in;
                if (in)
                    *start = *end = line - text + len;
            }
        } else if (in) {
            char *eq = strchr(t, '=');
            if (eq && *t != ';') {
                *eq = 0;
                if (strcasecmp(trim(t), key) == 0) {
                    *start = line - text;
                    *end = *start + len;
                    *found = 1;
                    free(copy);
                    return;
                }
            }
            if (*t)
                *start = *end = line - text + len;
        }
        free(copy);
        line += len;
    }
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *ret, int size, const char *path)
{
    char *text = read_all(path);
    const char *value = def ? def : "";
    char *copy = NULL;
    long start, end;
    int found, has_section;
    find(text, section, key, &start, &end, &found, &has_section);
    if (found) {
        copy = strndup(text + start, end - start);
        value = trim(strchr(copy, '=') + 1);
    }
    if (size > 0) {
        strncpy(ret, value, size - 1);
        ret[size - 1] = 0;
    }
    free(copy);
    free(text);
    return size > 0 ? (int)strlen(ret) : 0;
}

long WritePrivateProfileString(const char *section, const char *key, const char *val, const char *path)
{
    char *text = read_all(path), *p = unix_path(path);
    long start, end;
    int found, has_section;
    FILE *f;
    find(text, section, key, &start, &end, &found, &has_section);
    f = fopen(p, "wb");
    free(p);
    if (!f) {
        free(text);
        return 0;
    }
    fwrite(text, 1, start, f);
    if (!has_section) {
        if (start > 0 && text[start - 1] != '\n')
            fputs("\n", f);
        fprintf(f, "[%s]\n", section);
    } else if (start > 0 && text[start - 1] != '\n')
        fputs("\n", f);
    fprintf(f, "%s=%s\n", key, val ? val : "");
    fputs(text + end, f);
    fclose(f);
    free(text);
    return 1;
}
