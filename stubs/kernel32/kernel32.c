/* Stand-in for the Windows kernel32 library: the entry points of TCmaint's Declare lines that
   its operations reach, GetPrivateProfileStringA and GetTempPathA. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static void trim(char *s)
{
    size_t n = strlen(s);
    while (n > 0 && strchr(" \t\r\n", s[n - 1]))
        s[--n] = '\0';
    size_t d = strspn(s, " \t");
    memmove(s, s + d, n - d + 1);
}

/* Copies at most size - 1 characters of value into ret and returns how many were copied. */
static int copy(char *ret, const char *value, int size)
{
    int n = (int)strlen(value);
    if (size <= 0)
        return 0;
    if (n > size - 1)
        n = size - 1;
    memcpy(ret, value, n);
    ret[n] = '\0';
    return n;
}

/* Reads key in [section] of an ini file, names compared without case; default when missing. */
int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char line[1024], *eq;
    int in_section = 0;
    FILE *f = fopen(file, "r");

    while (f && fgets(line, sizeof line, f)) {
        trim(line);
        if (line[0] == '[') {
            char *end = strchr(line, ']');
            if (end)
                *end = '\0';
            in_section = strcasecmp(line + 1, section) == 0;
        } else if (in_section && (eq = strchr(line, '=')) != NULL) {
            *eq = '\0';
            trim(line);
            trim(eq + 1);
            if (strcasecmp(line, key) == 0) {
                fclose(f);
                return copy(ret, eq + 1, size);
            }
        }
    }
    if (f)
        fclose(f);
    return copy(ret, def ? def : "", size);
}

/* The temp folder: TMP, else TEMP, ending in a separator; 0 when neither is set. */
int GetTempPathA(int size, char *buffer)
{
    char path[4096];
    const char *tmp = getenv("TMP");
    if (!tmp || !*tmp)
        tmp = getenv("TEMP");
    if (!tmp || !*tmp)
        return 0;
    snprintf(path, sizeof path, "%s%s", tmp, tmp[strlen(tmp) - 1] == '/' ? "" : "/");
    return copy(buffer, path, size);
}
