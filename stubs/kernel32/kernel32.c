/*
 * Stand-in for Windows' kernel32.dll on Mono/Linux: only the two profile (ini file) functions
 * that cIniFile declares, GetPrivateProfileStringW and WritePrivateProfileStringW. Mono passes
 * cIniFile's strings as UTF-8 char*, the return buffer too, so these work on char* and return
 * counts of characters. As on Windows: sections and keys match whatever their case, a missing
 * key gives the default, the file is made on the first write, a key that is there is replaced
 * and a new one goes at the end of its section (a new section at the end of the file).
 * Backslashes in the file name are taken as "/".
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef struct { char **lines; int count; const char *eol; } ini_t;

static void fix_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i < size - 1; i++) out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

/* Reads the file into lines without their line ends; a missing file gives no lines. */
static void ini_read(const char *file, ini_t *ini)
{
    char path[4096], *data, *p;
    long size;
    FILE *f;
    ini->lines = NULL; ini->count = 0; ini->eol = "\r\n";
    fix_path(file, path, sizeof path);
    if (!(f = fopen(path, "rb"))) return;
    fseek(f, 0, SEEK_END); size = ftell(f); fseek(f, 0, SEEK_SET);
    data = calloc(size + 1, 1);
    size = (long)fread(data, 1, size, f);
    fclose(f);
    if (size > 0 && !strstr(data, "\r\n") && strchr(data, '\n')) ini->eol = "\n";
    ini->lines = calloc(size + 2, sizeof(char *));
    for (p = data; *p; ) {
        char *end = strchr(p, '\n');
        if (end) *end = 0;
        if (end > p && end[-1] == '\r') end[-1] = 0;
        ini->lines[ini->count++] = strdup(p);
        if (!end) break;
        p = end + 1;
    }
    free(data);
}

static void ini_free(ini_t *ini)
{
    int i;
    for (i = 0; i < ini->count; i++) free(ini->lines[i]);
    free(ini->lines);
}

/* Copies s without its leading and trailing blanks into out. */
static void trim(const char *s, size_t len, char *out, size_t size)
{
    while (len && isspace((unsigned char)*s)) { s++; len--; }
    while (len && isspace((unsigned char)s[len - 1])) len--;
    if (len > size - 1) len = size - 1;
    memcpy(out, s, len);
    out[len] = 0;
}

/* 1 when the line is a section header, its name then in name. */
static int is_section(const char *line, char *name, size_t size)
{
    char t[4096], *close;
    trim(line, strlen(line), t, sizeof t);
    if (t[0] != '[' || !(close = strchr(t, ']'))) return 0;
    trim(t + 1, close - t - 1, name, size);
    return 1;
}

/* 1 when the line is "key=value" for this key, the value then in value. */
static int is_key(const char *line, const char *key, char *value, size_t size)
{
    char k[4096];
    const char *eq = strchr(line, '=');
    if (!eq) return 0;
    trim(line, eq - line, k, sizeof k);
    if (strcasecmp(k, key) != 0) return 0;
    if (value) trim(eq + 1, strlen(eq + 1), value, size);
    return 1;
}

/* Finds the key: its line index, or -1; *last is the last line of the section (-1: none). */
static int ini_find(ini_t *ini, const char *section, const char *key, int *last, char *value, size_t size)
{
    char name[4096];
    int i, in = 0;
    *last = -1;
    for (i = 0; i < ini->count; i++) {
        if (is_section(ini->lines[i], name, sizeof name)) {
            in = strcasecmp(name, section) == 0;
            if (in) *last = i;
        } else if (in) {
            if (ini->lines[i][0]) *last = i;
            if (is_key(ini->lines[i], key, value, size)) return i;
        }
    }
    return -1;
}

static int utf8_chars(const char *s)
{
    int n = 0;
    for (; *s; s++) if (((unsigned char)*s & 0xC0) != 0x80) n++;
    return n;
}

int GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char value[4096];
    const char *result = def ? def : "";
    int last;
    size_t len;
    ini_t ini;
    if (!ret || size <= 0) return 0;
    ini_read(file, &ini);
    if (section && key && ini_find(&ini, section, key, &last, value, sizeof value) >= 0) result = value;
    len = strlen(result);
    if (len > (size_t)size - 1) {
        len = size - 1;
        while (len && ((unsigned char)result[len] & 0xC0) == 0x80) len--;
    }
    memcpy(ret, result, len);
    ret[len] = 0;
    ini_free(&ini);
    return utf8_chars(ret);
}

int WritePrivateProfileStringW(const char *section, const char *key, const char *value, const char *file)
{
    char path[4096];
    int i, last, at;
    FILE *f;
    ini_t ini;
    if (!section || !key) return 0;
    if (!value) value = "";
    ini_read(file, &ini);
    at = ini_find(&ini, section, key, &last, NULL, 0);
    fix_path(file, path, sizeof path);
    if (!(f = fopen(path, "wb"))) { ini_free(&ini); return 0; }
    for (i = 0; i < ini.count; i++) {
        if (i == at) fprintf(f, "%s=%s%s", key, value, ini.eol);
        else fprintf(f, "%s%s", ini.lines[i], ini.eol);
        if (at < 0 && i == last) fprintf(f, "%s=%s%s", key, value, ini.eol);
    }
    if (last < 0) fprintf(f, "[%s]%s%s=%s%s", section, ini.eol, key, value, ini.eol);
    fclose(f);
    ini_free(&ini);
    return 1;
}
