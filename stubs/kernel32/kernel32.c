/* Stand-in for the one Windows kernel32 call PriceUpdate makes: GetPrivateProfileString, which
 * reads a value from an INI file. Built by src/PriceUpdate.vbproj with gcc into libkernel32.so
 * beside PriceUpdate.exe, where Mono binds the program's `Declare Auto ... Lib "kernel32"`
 * (strings are UTF-8). Sections and keys match case-insensitively, surrounding blanks are
 * trimmed, the default is copied when the file, section or key is missing, and the return value
 * is the number of characters copied, as on Windows. Backslashes in the file's path are taken
 * as this machine's separators. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static int copy_out(const char *value, char *out, int size)
{
    int n;
    if (size <= 0) return 0;
    n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = '\0';
    return n;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *out, int size, const char *path)
{
    char line[4096], unix_path[4096], *p;
    int in_section = 0;
    FILE *f;
    snprintf(unix_path, sizeof unix_path, "%s", path);
    for (p = unix_path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(unix_path, "r");
    if (f == NULL) return copy_out(def ? def : "", out, size);
    while (fgets(line, sizeof line, f) != NULL) {
        char *s = trim(line), *eq;
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close != NULL) *close = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
        } else if (in_section && *s != ';' && (eq = strchr(s, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(s), key) == 0) {
                fclose(f);
                return copy_out(trim(eq + 1), out, size);
            }
        }
    }
    fclose(f);
    return copy_out(def ? def : "", out, size);
}
