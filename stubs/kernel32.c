/* Stand-in for Windows' kernel32: only GetPrivateProfileStringA, the INI reader that
   Form_Main.GetINIString calls. Mono loads it as libkernel32.so for Lib "kernel32". */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Copies the value of key in [section] of file, or def when the file, the section or the key is
   missing, into buf: at most size - 1 characters and a closing NUL. Returns the count copied. */
int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char line[1024], found[1024];
    const char *value = def;
    int in_section = 0, n;
    FILE *f = fopen(file, "r");

    if (f) {
        while (value == def && fgets(line, sizeof line, f)) {
            char *s = trim(line), *eq;
            if (*s == ';' || *s == '\0')
                continue;
            if (*s == '[') {
                char *close = strchr(s, ']');
                if (close)
                    *close = '\0';
                in_section = strcasecmp(trim(s + 1), section) == 0;
            } else if (in_section && (eq = strchr(s, '='))) {
                *eq = '\0';
                if (strcasecmp(trim(s), key) == 0)
                    value = strcpy(found, trim(eq + 1));
            }
        }
        fclose(f);
    }
    if (size <= 0)
        return 0;
    n = (int)strlen(value);
    if (n > size - 1)
        n = size - 1;
    memcpy(buf, value, n);
    buf[n] = '\0';
    return n;
}
