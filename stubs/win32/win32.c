/* Stand-in for the Windows logon calls that FenriRio.Net.AdUtility's Impersonator makes
 * (advapi32's LogonUser, DuplicateToken, RevertToSelf; kernel32's CloseHandle). Built as
 * libadvapi32.so and libkernel32.so: a logon succeeds and hands back the current process's user
 * id as the token, which Mono's WindowsIdentity takes on Unix. */
#include <stdint.h>
#include <unistd.h>

int LogonUser(const char *user, const char *domain, const char *password, int type, int provider, intptr_t *token)
{
    *token = (intptr_t)geteuid();
    return 1;
}

int DuplicateToken(intptr_t token, int level, intptr_t *duplicate)
{
    *duplicate = token;
    return 1;
}

int RevertToSelf(void) { return 1; }

int CloseHandle(intptr_t handle) { return 1; }
