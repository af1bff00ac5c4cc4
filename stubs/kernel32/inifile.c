/*
 * Stand-in for kernel32.dll's WritePrivateProfileString, the one Windows call of H2000RT's modIni
 * (IniWrite, which writes CustomRT.ini), not to be had off Windows. H2000RT.dll.config beside
 * H2000RT.dll, in the test and example outputs only, maps kernel32.dll to this library. Under
 * Mono the `Declare Auto` strings arrive as UTF-8 and the name is looked up as written.
 * It writes key=value into the INI file for real: the key's line is replaced, or the key is added
 * after the last line of its section, or the section is added at the end of the file (created
 * when missing). Names match regardless of case; new lines end in CRLF; backslashes in the file
 * name become slashes. Returns 1, or 0 when the file cannot be read or written.
 * Build: gcc -shared -fPIC -o libinifile.so inifile.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* True when s (after blanks) is name, then blanks, then the character close. */
static int name_is(const char *s, const char *name, char close)
{
    size_t n = strlen(name);
    while (*s == ' ' || *s == '\t') s++;
    if (strncasecmp(s, name, n) != 0) return 0;
    s += n;
    while (*s == ' ' || *s == '\t') s++;
    return *s == close;
}

static void put(FILE *f, const char *from, const char *to)
{
    fwrite(from, 1, to - from, f);
    if (to > from && to[-1] != '\n') fputs("\r\n", f);
}

int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    char path[4096], *text, *p, *key_at = NULL, *key_end = NULL, *insert_at = NULL;
    long size = 0;
    int in_section = 0, ok;
    FILE *f;

    if (!section || !key || !value || !file || strlen(file) >= sizeof path) return 0;
    strcpy(path, file);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';

    f = fopen(path, "rb");
    if (f) {
        fseek(f, 0, SEEK_END);
        size = ftell(f);
        fseek(f, 0, SEEK_SET);
    }
    text = malloc(size + 1);
    if (!text || (f && fread(text, 1, size, f) != (size_t)size)) {
        if (f) fclose(f);
        free(text);
        return 0;
    }
    if (f) fclose(f);
    text[size] = 0;

    for (p = text; *p; ) {
        char *next = strchr(p, '\n'), *s = p;
        next = next ? next + 1 : p + strlen(p);
        while (*s == ' ' || *s == '\t') s++;
        if (*s == '[') {
            if (in_section) break;
            in_section = name_is(s + 1, section, ']');
            if (in_section) insert_at = next;
        } else if (in_section) {
            if (name_is(s, key, '=')) {
                key_at = p;
                key_end = next;
                break;
            }
            if (*s != '\r' && *s != '\n' && *s != 0) insert_at = next;
        }
        p = next;
    }

    f = fopen(path, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    if (key_at) {
        put(f, text, key_at);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(key_end, f);
    } else if (insert_at) {
        put(f, text, insert_at);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(insert_at, f);
    } else {
        put(f, text, text + size);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    ok = fclose(f) == 0;
    free(text);
    return ok;
}
