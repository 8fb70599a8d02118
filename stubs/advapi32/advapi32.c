/* Stand-in for the Windows sign-in calls of advapi32.dll that part 001's Impersonation declares.
   LogonUser logs on an existing local account by its name (the password is not checked) and gives its
   uid as the token; DuplicateToken hands the same token on. Mono's WindowsIdentity(token).Impersonate()
   then switches the thread to that uid when run as root. Built by part 001's build as libadvapi32.so. */
#include <pwd.h>
#include <stddef.h>
#include <stdint.h>

int LogonUser(const char *user, const char *domain, const char *password, int logonType, int provider, intptr_t *token)
{
    struct passwd *account = getpwnam(user);
    if (account == NULL)
        return 0;
    *token = (intptr_t)account->pw_uid;
    return 1;
}

int DuplicateToken(intptr_t existingToken, int impersonationLevel, intptr_t *duplicateToken)
{
    *duplicateToken = existingToken;
    return 1;
}
