/* Stand-in for the one kernel32 call the suite makes, GetPrivateProfileString: reads a key of a
   section of an INI file (names compared without case; paths may use backslashes). Mono reaches it
   through the dllmap in the program's .config. Build: gcc -shared -fPIC -o libkernel32.so ini.c */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

static int copy_out(const char *value, char *out, int size)
{
    int n = (int)strlen(value);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = 0;
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *out, int size, const char *file)
{
    char path[4096], line[4096], *p, *eq;
    int in_section = 0;
    FILE *f;
    strncpy(path, file ? file : "", sizeof path - 1);
    path[sizeof path - 1] = 0;
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                char *end = strchr(p, ']');
                if (end) *end = 0;
                in_section = section && strcasecmp(trim(p + 1), section) == 0;
            } else if (in_section && *p != ';' && (eq = strchr(p, '=')) != NULL) {
                *eq = 0;
                if (key && strcasecmp(trim(p), key) == 0) {
                    fclose(f);
                    return copy_out(trim(eq + 1), out, size);
                }
            }
        }
        fclose(f);
    }
    return copy_out(def ? def : "", out, size);
}
