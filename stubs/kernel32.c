/*
 * Stand-in for the one Windows kernel32 function the program declares, GetPrivateProfileStringA,
 * which cannot be had off Windows. Built as libkernel32.so, which Mono loads for Lib "kernel32".
 * It reads the ini file named: the section and key are found without regard to case, the value is
 * trimmed, and the default is given when either is missing. At most nSize-1 characters and a null
 * are written into the buffer, and the count of characters written is returned. Backslashes in the
 * file name are folder separators, as on Windows.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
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

int GetPrivateProfileStringA(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                             char *lpReturnedString, int nSize, const char *lpFileName)
{
    char line[4096], *path, *p, *eq, *name, *value = NULL;
    const char *result = lpDefault ? lpDefault : "";
    int inSection = 0, len;
    FILE *fp;

    path = strdup(lpFileName);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    fp = fopen(path, "r");
    free(path);
    if (fp) {
        while (value == NULL && fgets(line, sizeof line, fp)) {
            name = trim(line);
            if (*name == '[') {
                p = strchr(name, ']');
                if (p) *p = '\0';
                inSection = strcasecmp(trim(name + 1), lpAppName) == 0;
            } else if (inSection && (eq = strchr(name, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(name), lpKeyName) == 0) value = trim(eq + 1);
            }
        }
        fclose(fp);
        if (value) result = value;
    }
    if (nSize <= 0) return 0;
    len = (int)strlen(result);
    if (len > nSize - 1) len = nSize - 1;
    memcpy(lpReturnedString, result, len);
    lpReturnedString[len] = '\0';
    return len;
}
