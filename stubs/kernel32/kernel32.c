/* Stand-in for the two Windows kernel32 INI functions that IniClass calls, so that it runs under Mono.
   Built into libkernel32.so (see README). [section] headers and key=value lines; names match
   without regard to letter case. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

/* The section name of a "[name]" line, or NULL for any other line. */
static char *section_of(char *line)
{
    char *s = trim(line), *e;
    if (*s != '[' || !(e = strchr(s, ']'))) return NULL;
    *e = '\0';
    return trim(s + 1);
}

/* Splits a "key=value" line; the key, or NULL where there is no '='. */
static char *key_of(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq) return NULL;
    *eq = '\0';
    *value = trim(eq + 1);
    return trim(line);
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    char line[4096], *name, *k, *v = NULL;
    const char *found = def ? def : "";
    int in_section = 0, n;
    FILE *f = fopen(file, "r");
    while (f && fgets(line, sizeof line, f)) {
        char copy[4096];
        strcpy(copy, line);
        if ((name = section_of(copy))) in_section = strcasecmp(name, app) == 0;
        else if (in_section && (k = key_of(line, &v)) && strcasecmp(k, key) == 0) { found = v; break; }
    }
    if (size <= 0) n = 0;
    else {
        n = (int)strlen(found);
        if (n > size - 1) n = size - 1;
        memcpy(ret, found, n);
        ret[n] = '\0';
    }
    if (f) fclose(f);
    return n;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char *text = NULL, *line, *next, *name, *k, *v;
    long len = 0;
    int in_section = 0, done = 0;
    FILE *f = fopen(file, "rb");
    if (f) {
        fseek(f, 0, SEEK_END);
        len = ftell(f);
        rewind(f);
        text = calloc(len + 1, 1);
        len = (long)fread(text, 1, len, f);
        fclose(f);
    }
    if (!(f = fopen(file, "wb"))) { free(text); return 0; }
    for (line = text; line && *line; line = next) {
        char copy[4096];
        next = strchr(line, '\n');
        if (next) *next++ = '\0';
        snprintf(copy, sizeof copy, "%s", line);
        if ((name = section_of(copy))) {
            if (in_section && !done) { fprintf(f, "%s=%s\r\n", key, value); done = 1; }
            in_section = strcasecmp(name, app) == 0;
        } else if (in_section && !done) {
            snprintf(copy, sizeof copy, "%s", line);
            if ((k = key_of(copy, &v)) && strcasecmp(k, key) == 0) {
                fprintf(f, "%s=%s\r\n", key, value);
                done = 1;
                continue;
            }
        }
        fprintf(f, "%s\n", line);
    }
    if (!done) {
        if (!in_section) fprintf(f, "[%s]\r\n", app);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    fclose(f);
    free(text);
    return 1;
}
