/* Stand-in for the Windows DLL functions RD1SETUP calls: kernel32's
   GetPrivateProfileStringA and GetPrivateProfileIntA (INI files) and
   shell32's IsUserAnAdmin (administrator here means root).
   Built as libshell32.so beside the program; Mono sends kernel32.dll calls to
   the process's global symbols, which this library joins once it is loaded. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

static void (*on_admin_check)(void);

/* The host's hook: called when the program asks for administrator rights,
   that is, once it has passed its OS check. */
void SetAdminCheckHook(void (*hook)(void))
{
    on_admin_check = hook;
}

int IsUserAnAdmin(void)
{
    if (on_admin_check)
        on_admin_check();
    return geteuid() == 0;
}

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

/* Finds key in [section] of the file; copies its value into out. Returns 1 when found. */
static int read_value(const char *section, const char *key, const char *fileName, char *out, size_t size)
{
    char path[4096], line[8192];
    int inSection = 0, found = 0;
    FILE *f;
    size_t i;

    for (i = 0; fileName[i] && i < sizeof path - 1; i++)
        path[i] = fileName[i] == '\\' ? '/' : fileName[i];
    path[i] = '\0';
    f = fopen(path, "r");
    if (!f)
        return 0;
    while (!found && fgets(line, sizeof line, f)) {
        char *s = trim(line), *eq;
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close)
                *close = '\0';
            inSection = strcasecmp(trim(s + 1), section) == 0;
        } else if (inSection && *s != ';' && (eq = strchr(s, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(s), key) == 0) {
                snprintf(out, size, "%s", trim(eq + 1));
                found = 1;
            }
        }
    }
    fclose(f);
    return found;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *defaultValue,
                             char *returned, int size, const char *fileName)
{
    if (size <= 0)
        return 0;
    if (!read_value(section, key, fileName, returned, (size_t)size))
        snprintf(returned, (size_t)size, "%s", defaultValue ? defaultValue : "");
    return (int)strlen(returned);
}

int GetPrivateProfileIntA(const char *section, const char *key, int defaultValue, const char *fileName)
{
    char value[64];
    if (!read_value(section, key, fileName, value, sizeof value))
        return defaultValue;
    return atoi(value);
}
