/* Stand-in for the Win32 library "kernel32", which is not on this OS: the two private profile
   functions that Ini.IniFile calls, doing the real work on the named INI file. Lines are KEY=VALUE
   under [SECTION]; names match ignoring case. FxMdacPlugIn.dll.config maps the library name here. */
#define _GNU_SOURCE
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **line; int count; } ini_t;

/* Paths come in Windows form. */
static char *unix_path(const char *path) {
    char *p = strdup(path);
    for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

static ini_t ini_read(const char *path) {
    ini_t ini = { NULL, 0 };
    char *buf = NULL, *p = unix_path(path);
    size_t cap = 0;
    FILE *f = fopen(p, "r");
    free(p);
    while (f && getline(&buf, &cap, f) != -1) {
        buf[strcspn(buf, "\r\n")] = 0;
        ini.line = realloc(ini.line, (ini.count + 1) * sizeof *ini.line);
        ini.line[ini.count++] = strdup(buf);
    }
    if (f) fclose(f);
    free(buf);
    return ini;
}

static void ini_free(ini_t *ini) {
    for (int i = 0; i < ini->count; i++) free(ini->line[i]);
    free(ini->line);
}

/* Compares the n characters at s, blanks around them left out, with name, ignoring case. */
static int same_name(const char *s, size_t n, const char *name) {
    while (n && isspace((unsigned char)*s)) s++, n--;
    while (n && isspace((unsigned char)s[n - 1])) n--;
    return n == strlen(name) && strncasecmp(s, name, n) == 0;
}

static int is_section(const char *line) {
    while (isspace((unsigned char)*line)) line++;
    return *line == '[';
}

/* Finds the section's header line and the end of its lines; returns -1 where it is missing. */
static int find_section(const ini_t *ini, const char *section, int *end) {
    int start = -1;
    for (int i = 0; i < ini->count; i++) {
        if (!is_section(ini->line[i])) continue;
        if (start >= 0) { *end = i; return start; }
        char *open = strchr(ini->line[i], '['), *close = strchr(open, ']');
        if (close && same_name(open + 1, close - open - 1, section)) start = i;
    }
    *end = ini->count;
    return start;
}

/* Finds the key's line within the section's lines; returns -1 where it is missing. */
static int find_key(const ini_t *ini, int start, int end, const char *key) {
    for (int i = start + 1; i < end; i++) {
        char *eq = strchr(ini->line[i], '=');
        if (eq && same_name(ini->line[i], eq - ini->line[i], key)) return i;
    }
    return -1;
}

static void remove_lines(ini_t *ini, int from, int to) {
    for (int i = from; i < to; i++) free(ini->line[i]);
    memmove(ini->line + from, ini->line + to, (ini->count - to) * sizeof *ini->line);
    ini->count -= to - from;
}

static void insert_line(ini_t *ini, int at, char *line) {
    ini->line = realloc(ini->line, (ini->count + 1) * sizeof *ini->line);
    memmove(ini->line + at + 1, ini->line + at, (ini->count - at) * sizeof *ini->line);
    ini->line[at] = line;
    ini->count++;
}

static char *key_line(const char *key, const char *val) {
    char *line;
    return asprintf(&line, "%s=%s", key, val) < 0 ? NULL : line;
}

/* A NULL key removes the whole section, a NULL value removes the key. */
long WritePrivateProfileString(const char *section, const char *key, const char *val, const char *path) {
    ini_t ini = ini_read(path);
    int end, start = find_section(&ini, section, &end);
    if (start < 0 && key && val) {
        char *header;
        if (asprintf(&header, "[%s]", section) >= 0) insert_line(&ini, ini.count, header);
        insert_line(&ini, ini.count, key_line(key, val));
    } else if (start >= 0 && !key) {
        remove_lines(&ini, start, end);
    } else if (start >= 0) {
        int at = find_key(&ini, start, end, key);
        if (at >= 0 && !val) {
            remove_lines(&ini, at, at + 1);
        } else if (at >= 0) {
            /* The key keeps its spelling in the file. */
            char *line;
            int n = strchr(ini.line[at], '=') - ini.line[at];
            if (asprintf(&line, "%.*s=%s", n, ini.line[at], val) >= 0) free(ini.line[at]), ini.line[at] = line;
        } else if (val) {
            while (end > start + 1 && ini.line[end - 1][strspn(ini.line[end - 1], " \t")] == 0) end--;
            insert_line(&ini, end, key_line(key, val));
        }
    }
    char *p = unix_path(path);
    FILE *f = fopen(p, "w");
    free(p);
    for (int i = 0; f && i < ini.count; i++) fprintf(f, "%s\r\n", ini.line[i]);
    ini_free(&ini);
    return f && fclose(f) == 0;
}

/* Gives the value, or def where the section or key is missing, cut to size - 1 characters. */
int GetPrivateProfileString(const char *section, const char *key, const char *def, char *ret, int size, const char *path) {
    ini_t ini = ini_read(path);
    int end, start = find_section(&ini, section, &end);
    int at = start < 0 ? -1 : find_key(&ini, start, end, key);
    const char *val = def ? def : "";
    if (at >= 0) {
        val = strchr(ini.line[at], '=') + 1;
        while (isspace((unsigned char)*val)) val++;
    }
    int n = 0;
    if (size > 0) {
        n = strlen(val) < (size_t)size ? (int)strlen(val) : size - 1;
        while (at >= 0 && n > 0 && isspace((unsigned char)val[n - 1])) n--;
        memcpy(ret, val, n);
        ret[n] = 0;
    }
    ini_free(&ini);
    return n;
}
