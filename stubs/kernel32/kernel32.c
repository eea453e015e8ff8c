/* Stand-in for the profile functions of kernel32 on a machine without Windows:
 * GetPrivateProfileStringA and WritePrivateProfileStringA over an INI file, built as
 * libkernel32.so beside the exe, where Mono looks for the "kernel32" of a Declare.
 * Sections and keys match without case, '\' in the path is a separator, the file is made
 * on the first write, a null value deletes the key and a null key the section.
 * GetPrivateProfileStringA's size and result are a DWORD, VB Integer; the setup program reads
 * WritePrivateProfileStringA's result as VB Long, so that one is 64-bit. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAX_LINES 4096
#define MAX_LINE 4096

static char lines[MAX_LINES][MAX_LINE];
static int count;

static void unix_path(const char *in, char *out, size_t size) {
    snprintf(out, size, "%s", in);
    for (char *p = out; *p; p++) if (*p == '\\') *p = '/';
}

static char *trim(char *s) {
    while (isspace((unsigned char)*s)) s++;
    char *end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

static void load(const char *path) {
    FILE *f = fopen(path, "r");
    count = 0;
    if (!f) return;
    while (count < MAX_LINES && fgets(lines[count], MAX_LINE, f)) {
        lines[count][strcspn(lines[count], "\r\n")] = 0;
        count++;
    }
    fclose(f);
}

/* The section header of line i, or NULL; name is set to its trimmed name. */
static int is_section(int i, char *name) {
    char buf[MAX_LINE], *s;
    strcpy(buf, lines[i]);
    s = trim(buf);
    if (*s != '[' || !strchr(s, ']')) return 0;
    *strchr(s, ']') = 0;
    strcpy(name, trim(s + 1));
    return 1;
}

/* The line of key in section, or -1; *start and *end bound the section's lines (start -1: none). */
static int find(const char *section, const char *key, int *start, int *end) {
    char name[MAX_LINE];
    *start = -1;
    *end = count;
    for (int i = 0; i < count; i++) {
        if (is_section(i, name)) {
            if (*start >= 0) { *end = i; break; }
            if (strcasecmp(name, section) == 0) *start = i;
        }
    }
    if (*start < 0 || !key) return -1;
    for (int i = *start + 1; i < *end; i++) {
        char buf[MAX_LINE], *eq;
        strcpy(buf, lines[i]);
        eq = strchr(buf, '=');
        if (!eq) continue;
        *eq = 0;
        if (strcasecmp(trim(buf), key) == 0) return i;
    }
    return -1;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *buffer, unsigned int size, const char *file) {
    char path[MAX_LINE];
    const char *value = def ? def : "";
    int start, end, at;
    if (!buffer || size == 0) return 0;
    unix_path(file, path, sizeof path);
    load(path);
    at = find(section, key, &start, &end);
    if (at >= 0) value = trim(strchr(lines[at], '=') + 1);
    size_t n = strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = 0;
    return (unsigned int)n;
}

long long WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                                     const char *file) {
    char path[MAX_LINE];
    int start, end, at;
    FILE *f;
    if (!section) return 0;
    unix_path(file, path, sizeof path);
    load(path);
    at = find(section, key, &start, &end);
    if (!key) {                                   /* delete the section */
        if (start >= 0) {
            memmove(lines[start], lines[end], (size_t)(count - end) * MAX_LINE);
            count -= end - start;
        }
    } else if (!value) {                          /* delete the key */
        if (at >= 0) {
            memmove(lines[at], lines[at + 1], (size_t)(count - at - 1) * MAX_LINE);
            count--;
        }
    } else {
        if (count + 2 > MAX_LINES) return 0;
        if (start < 0) {                          /* a new section at the end */
            snprintf(lines[count++], MAX_LINE, "[%s]", section);
            start = count - 1;
            end = count;
        }
        if (at < 0) {                             /* a new key at the section's end */
            while (end > start + 1 && lines[end - 1][strspn(lines[end - 1], " \t")] == 0) end--;
            memmove(lines[end + 1], lines[end], (size_t)(count - end) * MAX_LINE);
            count++;
            at = end;
        }
        snprintf(lines[at], MAX_LINE, "%s=%s", key, value);
    }
    f = fopen(path, "w");
    if (!f) return 0;
    for (int i = 0; i < count; i++) fprintf(f, "%s\n", lines[i]);
    fclose(f);
    return 1;
}
