/* Stand-in for the Windows kernel32 profile (.ini) functions that Module1 declares, built as libkernel32.so
   for Mono on Linux: GetPrivateProfileStringA, GetPrivateProfileIntA and WritePrivateProfileStringA,
   doing the real work on the file. CreateFileA, DeviceIoControl and CloseHandle (GetSUID(True)) stay out:
   Mono refuses to marshal DeviceIoControl's ByRef Object argument before any native code runs, and
   GetSUID's Catch then takes its WMI path. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Reads the file named file (a backslash standing for a folder separator) into a NUL-terminated text,
   NULL where it can't be read; path receives the file's Linux path. */
static char *load(const char *file, char *path, size_t size)
{
    snprintf(path, size, "%s", file);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    rewind(f);
    char *text = malloc(n + 1);
    text[fread(text, 1, n, f)] = 0;
    fclose(f);
    return text;
}

static const char *line_end(const char *s)
{
    const char *e = strchr(s, '\n');
    return e ? e + 1 : s + strlen(s);
}

/* Whether [s, e), its trailing blanks left out, is name in any letter case. */
static int match(const char *s, const char *e, const char *name)
{
    while (e > s && isspace((unsigned char)e[-1])) e--;
    return strlen(name) == (size_t)(e - s) && strncasecmp(s, name, e - s) == 0;
}

/* Reads the line [s, e): a section header sets *in to whether it is section and gives 1; a line
   key=... inside section gives 2 and sets *value to the text after '='; any other line gives 0. */
static int parse(const char *s, const char *e, const char *section, const char *key, int *in, const char **value)
{
    while (s < e && isspace((unsigned char)*s)) s++;
    if (s < e && *s == '[') {
        const char *close = memchr(s, ']', e - s);
        *in = match(s + 1, close ? close : e, section);
        return 1;
    }
    const char *eq = memchr(s, '=', e - s);
    if (!*in || !eq || !match(s, eq, key)) return 0;
    *value = eq + 1;
    return 2;
}

long GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buffer, int size, const char *file)
{
    char path[4096];
    char *text = load(file, path, sizeof path);
    const char *value = NULL, *end = NULL;
    int in = 0;
    for (const char *s = text; s && *s && !value; s = end) {
        end = line_end(s);
        parse(s, end, section, key, &in, &value);
    }
    if (!value) {
        value = def ? def : "";
        end = value + strlen(value);
    }
    while (value < end && isspace((unsigned char)*value)) value++;
    while (end > value && isspace((unsigned char)end[-1])) end--;
    long n = 0;
    if (size > 0) {
        n = end - value < size ? end - value : size - 1;
        memcpy(buffer, value, n);
        buffer[n] = 0;
    }
    free(text);
    return n;
}

int GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char value[64];
    if (GetPrivateProfileStringA(section, key, NULL, value, sizeof value, file) == 0) return def;
    return (int)strtol(value, NULL, 10);
}

long WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char path[4096];
    char *text = load(file, path, sizeof path);
    FILE *f = fopen(path, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    const char *old;
    int in = 0, done = 0;
    for (const char *s = text, *e; s && *s; s = e) {
        e = line_end(s);
        int was = in, kind = parse(s, e, section, key, &in, &old);
        if (!done && (kind == 2 || (kind == 1 && was))) {
            if (value) fprintf(f, "%s=%s\r\n", key, value);
            done = 1;
            if (kind == 2) continue;
        }
        fwrite(s, 1, e - s, f);
    }
    if (!done && value) {
        if (text && *text && text[strlen(text) - 1] != '\n') fputs("\r\n", f);
        if (!in) fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    free(text);
    return fclose(f) == 0;
}
