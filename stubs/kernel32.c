/* Stand-in for Windows' kernel32 GetPrivateProfileString, declared in mileRio's src/ModMedihome.vb
 * (SuClientReadToString reads SuClient.ini with it). Mono marshals the strings as UTF-8 char*.
 * Build: gcc -shared -fPIC -O2 -o libkernel32.so kernel32.c ; put libkernel32.so beside the exe. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* Trims spaces, tabs and a trailing \r or \n in place; returns the start of the trimmed text. */
static char *trim(char *s)
{
    char *end;
    while (*s == ' ' || *s == '\t') s++;
    end = s + strlen(s);
    while (end > s && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n')) end--;
    *end = '\0';
    return s;
}

/* Copies value into ret, at most size-1 bytes (never splitting a UTF-8 character) plus NUL. */
static int copy_out(const char *value, char *ret, int size)
{
    int n;
    if (ret == NULL || size <= 0) return 0;
    n = (int)strlen(value);
    if (n > size - 1) {
        n = size - 1;
        while (n > 0 && ((unsigned char)value[n] & 0xC0) == 0x80) n--;
    }
    memcpy(ret, value, n);
    ret[n] = '\0';
    return n;
}

/* Section and key names compare without regard to case, as on Windows. */
int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    char path[4096], line[4096], *p, *eq;
    int in_section = 0;
    FILE *f;

    if (def == NULL) def = "";
    if (section == NULL || key == NULL || file == NULL) return copy_out(def, ret, size);

    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';

    f = fopen(path, "r");
    if (f == NULL) return copy_out(def, ret, size);
    while (fgets(line, sizeof line, f) != NULL) {
        p = trim(line);
        if (strncmp(p, "\xEF\xBB\xBF", 3) == 0) p = trim(p + 3);  /* UTF-8 byte-order mark */
        if (*p == ';' || *p == '#' || *p == '\0') continue;
        if (*p == '[') {
            char *close = strchr(p, ']');
            if (close != NULL) *close = '\0';
            in_section = strcasecmp(trim(p + 1), section) == 0;
            continue;
        }
        if (!in_section || (eq = strchr(p, '=')) == NULL) continue;
        *eq = '\0';
        if (strcasecmp(trim(p), key) == 0) {
            fclose(f);
            return copy_out(trim(eq + 1), ret, size);
        }
    }
    fclose(f);
    return copy_out(def, ret, size);
}
