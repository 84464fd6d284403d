/* Stands in for the private-profile (INI file) functions of Windows' kernel32.dll that Files/OldIniFile.vb declares. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef struct {
    char **line;
    int count;
} Lines;

/* Reads the file into lines without their line ends; a missing file gives no lines. */
static void load(const char *path, Lines *l) {
    FILE *f = fopen(path, "rb");
    char *text, *p, *nl;
    long size;
    l->line = NULL;
    l->count = 0;
    if (!f) return;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(size + 1);
    size = (long)fread(text, 1, size, f);
    text[size] = 0;
    fclose(f);
    l->line = malloc(sizeof(char *) * (size + 1));
    for (p = text; *p; p = nl + 1) {
        if ((nl = strchr(p, '\n'))) *nl = 0;
        if (*p && p[strlen(p) - 1] == '\r') p[strlen(p) - 1] = 0;
        l->line[l->count++] = strdup(p);
        if (!nl) break;
    }
    free(text);
}

static int save(const char *path, Lines *l) {
    FILE *f = fopen(path, "wb");
    int i;
    if (!f) return 0;
    for (i = 0; i < l->count; i++) fprintf(f, "%s\r\n", l->line[i]);
    fclose(f);
    return 1;
}

static void release(Lines *l) {
    int i;
    for (i = 0; i < l->count; i++) free(l->line[i]);
    free(l->line);
}

/* Inserts text as line at; a NULL text removes the line at instead. */
static void edit(Lines *l, int at, const char *text) {
    if (text) {
        l->line = realloc(l->line, sizeof(char *) * (l->count + 1));
        memmove(l->line + at + 1, l->line + at, sizeof(char *) * (l->count - at));
        l->line[at] = strdup(text);
        l->count++;
    } else {
        free(l->line[at]);
        memmove(l->line + at, l->line + at + 1, sizeof(char *) * (l->count - at - 1));
        l->count--;
    }
}

/* Copies s without surrounding blanks into out (size bytes) and returns out. */
static char *trim(const char *s, size_t n, char *out, size_t size) {
    while (n && isspace((unsigned char)*s)) { s++; n--; }
    while (n && isspace((unsigned char)s[n - 1])) n--;
    if (n >= size) n = size - 1;
    memcpy(out, s, n);
    out[n] = 0;
    return out;
}

/* Gives the section name of a "[name]" line, or NULL for any other line. */
static char *section_of(const char *line, char *out, size_t size) {
    const char *end;
    while (isspace((unsigned char)*line)) line++;
    if (*line != '[' || !(end = strchr(line, ']'))) return NULL;
    return trim(line + 1, end - line - 1, out, size);
}

/* Gives the key name of a "key=value" line (and its value, NULL without "="), or NULL for blank and comment lines. */
static char *key_of(const char *line, char *out, size_t size, const char **value) {
    const char *eq = strchr(line, '=');
    trim(line, eq ? (size_t)(eq - line) : strlen(line), out, size);
    *value = eq ? eq + 1 : NULL;
    return (*out && *out != ';') ? out : NULL;
}

/* Finds the first section named name: its header line and the line after its last one. */
static int find_section(Lines *l, const char *name, int *start, int *end) {
    char buf[1024];
    int i;
    for (i = 0; i < l->count; i++) {
        char *s = section_of(l->line[i], buf, sizeof buf);
        if (s && !strcasecmp(s, name)) {
            *start = i;
            for (i++; i < l->count && !section_of(l->line[i], buf, sizeof buf); i++);
            *end = i;
            return 1;
        }
    }
    return 0;
}

static int find_key(Lines *l, int start, int end, const char *name, const char **value) {
    char buf[1024];
    int i;
    for (i = start + 1; i < end; i++) {
        char *k = key_of(l->line[i], buf, sizeof buf, value);
        if (k && !strcasecmp(k, name)) return i;
    }
    return -1;
}

/* Copies one string, truncated to size - 1 characters; returns the characters copied. */
static int copy_string(char *buf, int size, const char *s) {
    int n = (int)strlen(s);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(buf, s, n);
    buf[n] = 0;
    return n;
}

/* Appends one name to a double-null-terminated list; returns 0 once the list is full (truncated). */
static int add_name(char *buf, int size, int *pos, const char *s) {
    int n = (int)strlen(s);
    if (*pos + n + 1 > size - 1) {
        n = size - 2 - *pos;
        if (n > 0) memcpy(buf + *pos, s, n);
        if (size >= 2) buf[size - 2] = 0;
        buf[size - 1] = 0;
        *pos = size - 2;
        return 0;
    }
    memcpy(buf + *pos, s, n + 1);
    *pos += n + 1;
    buf[*pos] = 0;
    return 1;
}

static int list_sections(Lines *l, char *buf, int size) {
    char name[1024];
    int i, pos = 0;
    if (size <= 0) return 0;
    buf[0] = 0;
    if (size > 1) buf[1] = 0;
    for (i = 0; i < l->count; i++)
        if (section_of(l->line[i], name, sizeof name) && !add_name(buf, size, &pos, name)) break;
    return pos;
}

static int list_keys(Lines *l, const char *section, char *buf, int size) {
    char name[1024];
    const char *value;
    int i, start, end, pos = 0;
    if (size <= 0) return 0;
    buf[0] = 0;
    if (size > 1) buf[1] = 0;
    if (!find_section(l, section, &start, &end)) return 0;
    for (i = start + 1; i < end; i++)
        if (key_of(l->line[i], name, sizeof name, &value) && !add_name(buf, size, &pos, name)) break;
    return pos;
}

/* Looks up a value: blanks around it and one pair of matching quotes are dropped; NULL when absent. */
static char *lookup(Lines *l, const char *section, const char *key, char *out, size_t size) {
    const char *value;
    int start, end;
    size_t n;
    if (!find_section(l, section, &start, &end) || find_key(l, start, end, key, &value) < 0 || !value) return NULL;
    trim(value, strlen(value), out, size);
    n = strlen(out);
    if (n >= 2 && (*out == '"' || *out == '\'') && out[n - 1] == *out) {
        memmove(out, out + 1, n - 2);
        out[n - 2] = 0;
    }
    return out;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int size, const char *file) {
    static char value[65536];
    Lines l;
    int ret;
    load(file, &l);
    if (!app) ret = list_sections(&l, buf, size);
    else if (!key) ret = list_keys(&l, app, buf, size);
    else if (lookup(&l, app, key, value, sizeof value)) ret = copy_string(buf, size, value);
    else {
        /* The default loses its trailing blanks. */
        size_t n = def ? strlen(def) : 0;
        while (n && def[n - 1] == ' ') n--;
        memcpy(value, def ? def : "", n);
        value[n] = 0;
        ret = copy_string(buf, size, value);
    }
    release(&l);
    return ret;
}

int GetPrivateProfileIntA(const char *app, const char *key, int def, const char *file) {
    char value[1024];
    Lines l;
    int ret = def;
    load(file, &l);
    if (app && key && lookup(&l, app, key, value, sizeof value) && *value) ret = (int)strtol(value, NULL, 10);
    release(&l);
    return ret;
}

int GetPrivateProfileSectionNamesA(char *buf, int size, const char *file) {
    Lines l;
    int ret;
    load(file, &l);
    ret = list_sections(&l, buf, size);
    release(&l);
    return ret;
}

/* A NULL key deletes the section, a NULL value deletes the key; a new key goes after the section's last entry. */
int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file) {
    const char *value;
    char line[65536];
    Lines l;
    int start, end, at, ret;
    if (!app) return 0;
    load(file, &l);
    if (!find_section(&l, app, &start, &end)) {
        if (key && str) {
            snprintf(line, sizeof line, "[%s]", app);
            edit(&l, l.count, line);
            start = l.count - 1;
            end = l.count;
        } else start = end = -1;
    }
    if (!key) {
        while (start >= 0 && end-- > start) edit(&l, start, NULL);
    } else if (start >= 0) {
        at = find_key(&l, start, end, key, &value);
        if (at >= 0) edit(&l, at, NULL);
        if (str) {
            if (at < 0)
                for (at = end; at > start + 1 && !*trim(l.line[at - 1], strlen(l.line[at - 1]), line, sizeof line); at--);
            snprintf(line, sizeof line, "%s=%s", key, str);
            edit(&l, at, line);
        }
    }
    ret = save(file, &l);
    release(&l);
    return ret;
}

/* Replaces the section's lines by the double-null-terminated "key=value" list; NULL contents delete the section. */
int WritePrivateProfileSectionA(const char *app, const char *str, const char *file) {
    char line[1024];
    Lines l;
    int start = -1, end, ret;
    if (!app) return 0;
    load(file, &l);
    if (find_section(&l, app, &start, &end)) {
        while (end-- > start + (str ? 1 : 0)) edit(&l, start + (str ? 1 : 0), NULL);
    } else if (str) {
        snprintf(line, sizeof line, "[%s]", app);
        edit(&l, l.count, line);
        start = l.count - 1;
    }
    for (end = start + 1; str && *str; str += strlen(str) + 1) edit(&l, end++, str);
    ret = save(file, &l);
    release(&l);
    return ret;
}
