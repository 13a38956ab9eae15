/* Stand-in for Windows' kernel32, which can't be had here: the two functions that
   IniReadWrite declares, reading and writing INI files. Mono passes their strings
   as UTF-8; a backslash in the file name separates folders, as in Windows.
   Built with gcc as libkernel32.so beside LiveUpdate.exe (see src/LiveUpdate.vbproj). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef struct {
    char *text;         /* the whole file, NUL-ended ("" where there is none) */
    long len;
    long key_start;     /* the key's line, -1 where the section lacks it */
    long key_end;       /* where that line's newline stands */
    long value_start;   /* after the key's '=' */
    long section_end;   /* after the section's last line, -1 where the file lacks it */
} Ini;

static FILE *open_ini(const char *file, const char *mode) {
    char *path = strdup(file), *c;
    FILE *f;
    for (c = path; *c; c++) if (*c == '\\') *c = '/';
    f = fopen(path, mode);
    free(path);
    return f;
}

/* names of sections and keys match without regard to case or surrounding blanks */
static int same_name(const char *s, long n, const char *name) {
    while (n > 0 && isspace((unsigned char)*s)) { s++; n--; }
    while (n > 0 && isspace((unsigned char)s[n - 1])) n--;
    return (long)strlen(name) == n && strncasecmp(s, name, n) == 0;
}

static void load(Ini *ini, const char *section, const char *key, const char *file) {
    FILE *f = open_ini(file, "rb");
    long pos = 0, end, next;
    int inside = 0;
    ini->len = 0;
    if (f) { fseek(f, 0, SEEK_END); ini->len = ftell(f); rewind(f); }
    ini->text = calloc(ini->len + 1, 1);
    if (f) { ini->len = fread(ini->text, 1, ini->len, f); fclose(f); }
    ini->key_start = ini->key_end = ini->value_start = ini->section_end = -1;
    while (pos < ini->len) {
        char *line = ini->text + pos, *eol = strchr(line, '\n'), *mark;
        end = eol ? eol - ini->text : ini->len;
        next = eol ? end + 1 : end;
        while (*line == ' ' || *line == '\t') line++;
        if (*line == '[') {
            mark = memchr(line, ']', ini->text + end - line);
            inside = mark && same_name(line + 1, mark - line - 1, section);
            if (inside) ini->section_end = next;
        } else if (inside && *line && !isspace((unsigned char)*line)) {
            ini->section_end = next;
            mark = memchr(line, '=', ini->text + end - line);
            if (mark && ini->key_start < 0 && same_name(line, mark - line, key)) {
                ini->key_start = pos;
                ini->key_end = end;
                ini->value_start = mark + 1 - ini->text;
            }
        }
        pos = next;
    }
}

int GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file) {
    Ini ini;
    const char *value = def ? def : "";
    long n = strlen(value), i, chars = 0;
    load(&ini, section, key, file);
    if (ini.key_start >= 0) {
        value = ini.text + ini.value_start;
        n = ini.key_end - ini.value_start;
        while (n > 0 && isspace((unsigned char)*value)) { value++; n--; }
        while (n > 0 && isspace((unsigned char)value[n - 1])) n--;
    }
    if (n > size - 1) n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = 0;
    /* the length in characters, not in UTF-8 bytes */
    for (i = 0; i < n; i++) if ((buffer[i] & 0xC0) != 0x80) chars++;
    free(ini.text);
    return chars;
}

int WritePrivateProfileStringW(const char *section, const char *key, const char *value,
                               const char *file) {
    Ini ini;
    FILE *f;
    long cut, resume;
    const char *lead = "";
    load(&ini, section, key, file);
    if (ini.key_start >= 0) {
        cut = ini.key_start;
        resume = ini.key_end;
    } else {
        cut = resume = ini.section_end >= 0 ? ini.section_end : ini.len;
    }
    if (cut > 0 && ini.text[cut - 1] != '\n') lead = "\n";
    f = open_ini(file, "wb");
    if (f) {
        fwrite(ini.text, 1, cut, f);
        if (ini.section_end < 0) fprintf(f, "%s[%s]\n", lead, section);
        else fputs(lead, f);
        fprintf(f, "%s=%s%s%s", key, value, ini.key_start < 0 ? "\n" : "", ini.text + resume);
        fclose(f);
    }
    free(ini.text);
    return f != NULL;
}
