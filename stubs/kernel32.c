/* Stand-in for the Windows ini API of kernel32 (GetPrivateProfileString), which the library
   declares with Lib "kernel32". Built as libkernel32.so beside the assemblies, where Mono looks
   for it. Reads a key of an ini file's section as Windows does: section and key compared without
   case, the value trimmed, the default when the key or the file is missing, at most nSize - 1
   characters copied. A '\' in the file's path is read as '/'. */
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
    int n = (int)strlen(value);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = '\0';
    return n;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *out, int size, const char *file)
{
    char path[4096], line[4096], *p, *eq, defcopy[4096];
    int in_section = 0;
    FILE *f;

    snprintf(path, sizeof path, "%s", file ? file : "");
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                eq = strchr(p, ']');
                if (eq) *eq = '\0';
                in_section = strcasecmp(trim(p + 1), section) == 0;
            } else if (in_section && (eq = strchr(p, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(p), key) == 0) {
                    fclose(f);
                    return copy_out(trim(eq + 1), out, size);
                }
            }
        }
        fclose(f);
    }
    snprintf(defcopy, sizeof defcopy, "%s", def ? def : "");
    return copy_out(trim(defcopy), out, size);
}
