/*
 * Stand-in for Windows' kernel32.dll, the one call the PowerHome plug-ins make:
 * GetPrivateProfileString reads an INI file for real. Sections and keys are matched without
 * regard to case, the value is trimmed, the default is copied when the key is absent, and the
 * number of characters copied is returned. Built to libkernel32.so, which Mono finds for
 * [DllImport("kernel32")] through LD_LIBRARY_PATH.
 */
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

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *ret, int size, const char *path)
{
    char line[4096], *s, *eq;
    const char *value = def ? def : "";
    int in_section = 0, n;
    FILE *f = fopen(path, "r");

    while (f && fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close) *close = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
        } else if (in_section && *s != ';' && (eq = strchr(s, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(s), key) == 0) {
                value = trim(eq + 1);
                break;
            }
        }
    }
    if (size <= 0) n = 0;
    else {
        n = (int)strlen(value);
        if (n > size - 1) n = size - 1;
        memmove(ret, value, n);
        ret[n] = '\0';
    }
    if (f) fclose(f);
    return n;
}
