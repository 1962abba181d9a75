/* Stand-in for the two INI functions of Windows' kernel32 that Config calls, built by gcc into
 * libkernel32.so beside the add-on so that Mono finds it for Lib "kernel32". Section and key are
 * matched case-insensitively; lines are read without their line ends and written with CRLF. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAXLINES 4096
#define LINELEN 2048

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Returns 1 for a "[section]" line naming sec, 0 for another section, -1 for any other line. */
static int is_section(const char *line, const char *sec)
{
    char buf[LINELEN], *s, *e;
    strncpy(buf, line, LINELEN - 1);
    buf[LINELEN - 1] = 0;
    s = trim(buf);
    if (*s != '[' || !(e = strchr(s, ']'))) return -1;
    *e = 0;
    return strcasecmp(trim(s + 1), sec) == 0;
}

/* Returns the value part when the line sets key, else NULL. The line is changed in place. */
static char *key_value(char *line, const char *key)
{
    char *eq = strchr(line, '=');
    if (!eq) return NULL;
    *eq = 0;
    if (strcasecmp(trim(line), key) != 0) { *eq = '='; return NULL; }
    return trim(eq + 1);
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    char line[LINELEN], *value = NULL;
    int in = 0, n;
    FILE *f = fopen(file, "r");
    if (size <= 0) return 0;
    while (f && !value && fgets(line, sizeof line, f)) {
        int s = is_section(line, app);
        if (s >= 0) in = s;
        else if (in) value = key_value(line, key);
    }
    if (!value) value = (char *)(def ? def : "");
    n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(ret, value, n);
    ret[n] = 0;
    if (f) fclose(f);
    return n;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    static char lines[MAXLINES][LINELEN];
    char copy[LINELEN];
    int count = 0, i, in = 0, found_section = 0, done = 0;
    FILE *f = fopen(file, "r");
    while (f && count < MAXLINES && fgets(lines[count], LINELEN, f)) {
        lines[count][strcspn(lines[count], "\r\n")] = 0;
        count++;
    }
    if (f) fclose(f);
    if (!(f = fopen(file, "w"))) return 0;
    for (i = 0; i < count; i++) {
        int s = is_section(lines[i], app);
        if (s >= 0) {
            if (in && !done) { fprintf(f, "%s=%s\r\n", key, value); done = 1; }
            in = s;
            found_section |= s;
        } else if (in && !done) {
            strcpy(copy, lines[i]);
            if (key_value(copy, key)) { fprintf(f, "%s=%s\r\n", key, value); done = 1; continue; }
        }
        fprintf(f, "%s\r\n", lines[i]);
    }
    if (!done) {
        if (!found_section) fprintf(f, "[%s]\r\n", app);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    fclose(f);
    return 1;
}
