/* Stand-in for the few Windows system calls (mpr.dll, kernel32.dll) that CyveDex makes through
 * Declare, for Mono on Linux. Mapped in by CyveDex.dll.config (dllmap). It answers as Windows does
 * on a machine without mapped network drives, and gives the locale from LC_ALL/LC_MESSAGES/LANG. */
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <pwd.h>

#define ERROR_NOT_CONNECTED 2250
#define LOCALE_SISO639LANGNAME 0x59
#define LOCALE_SISO3166CTRYNAME 0x5A

/* No drive letter is mapped to a network share here. */
int WNetGetConnectionA(const char *localName, char *remoteName, int *length)
{
    (void)localName; (void)remoteName; (void)length;
    return ERROR_NOT_CONNECTED;
}

int WNetGetUserA(const char *name, char *userName, int *length)
{
    struct passwd *pw = getpwuid(getuid());
    const char *u = pw ? pw->pw_name : "";
    (void)name;
    if ((int)strlen(u) + 1 > *length) { *length = (int)strlen(u) + 1; return 234; /* ERROR_MORE_DATA */ }
    strcpy(userName, u);
    return 0;
}

/* "de_DE.UTF-8" gives "de" (language) and "DE" (country). */
int GetLocaleInfo(unsigned int locale, unsigned int type, char *data, int size)
{
    const char *env = getenv("LC_ALL");
    char part[16] = "";
    (void)locale;
    if (!env || !*env) env = getenv("LC_MESSAGES");
    if (!env || !*env) env = getenv("LANG");
    if (!env || !*env || strlen(env) < 5 || env[2] != '_') env = "en_GB";
    if (type == LOCALE_SISO639LANGNAME) { part[0] = env[0]; part[1] = env[1]; part[2] = 0; }
    else if (type == LOCALE_SISO3166CTRYNAME) { part[0] = env[3]; part[1] = env[4]; part[2] = 0; }
    else return 0;
    if (size < 3) return 0;
    strcpy(data, part);
    return 3;
}
