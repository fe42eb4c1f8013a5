/* Stand-in for Windows' Kernel32 INI functions GetPrivateProfileString and
   WritePrivateProfileString, built into libKernel32.so so that Mono finds Lib "Kernel32".
   Section and key names are case-insensitive, backslashes in the file path are read as '/'. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

#define MAX_LINES 4096
#define LINE_LEN 1024

static void unix_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i < size - 1; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* Reads the file into lines; returns the count, or -1 when it cannot be opened. */
static int read_lines(const char *file, char lines[][LINE_LEN])
{
    char path[4096];
    FILE *f;
    int n = 0;
    unix_path(file, path, sizeof path);
    f = fopen(path, "r");
    if (!f) return -1;
    while (n < MAX_LINES && fgets(lines[n], LINE_LEN, f)) {
        lines[n][strcspn(lines[n], "\r\n")] = 0;
        n++;
    }
    fclose(f);
    return n;
}

/* 1 when the line is "[section]", 0 for another section, -1 for no section line. */
static int section_line(const char *line, const char *section)
{
    char buf[LINE_LEN], *s;
    size_t len;
    strcpy(buf, line);
    s = trim(buf);
    len = strlen(s);
    if (s[0] != '[' || s[len - 1] != ']') return -1;
    s[len - 1] = 0;
    return strcasecmp(trim(s + 1), section) == 0;
}

/* The value of the line when it holds key, else NULL. */
static char *key_value(char *line, const char *key)
{
    char *eq = strchr(line, '=');
    char name[LINE_LEN];
    if (!eq) return NULL;
    memcpy(name, line, eq - line);
    name[eq - line] = 0;
    return strcasecmp(trim(name), key) == 0 ? trim(eq + 1) : NULL;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    static char lines[MAX_LINES][LINE_LEN];
    const char *found = def ? def : "";
    int n = read_lines(file, lines), i, in_section = 0, len;
    char *value;
    for (i = 0; i < n; i++) {
        int s = section_line(lines[i], section);
        if (s >= 0) in_section = s;
        else if (in_section && (value = key_value(lines[i], key))) { found = value; break; }
    }
    if (size <= 0) return 0;
    len = strlen(found);
    if (len > size - 1) len = size - 1;
    memcpy(ret, found, len);
    ret[len] = 0;
    return len;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    static char lines[MAX_LINES][LINE_LEN];
    char path[4096];
    int n = read_lines(file, lines), i, in_section = 0, insert_at = -1, replace = -1;
    FILE *f;
    if (n < 0) n = 0;
    for (i = 0; i < n && replace < 0; i++) {
        int s = section_line(lines[i], section);
        if (s >= 0) in_section = s;
        if (in_section && s < 0 && key_value(lines[i], key)) replace = i;
        else if (in_section && (s == 1 || lines[i][0])) insert_at = i + 1;
    }
    unix_path(file, path, sizeof path);
    f = fopen(path, "w");
    if (!f) return 0;
    for (i = 0; i < n; i++) {
        if (i == insert_at && replace < 0) fprintf(f, "%s=%s\n", key, value);
        if (i == replace) fprintf(f, "%s=%s\n", key, value);
        else fprintf(f, "%s\n", lines[i]);
    }
    if (replace < 0 && insert_at == n) fprintf(f, "%s=%s\n", key, value);
    if (replace < 0 && insert_at < 0) fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    fclose(f);
    return 1;
}
