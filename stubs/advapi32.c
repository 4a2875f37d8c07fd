/* Stand-in for the Windows advapi32 library (advapi32.dll): the token calls that come before a
 * shutdown only report on stderr what they were asked and answer success. */
#include <stdio.h>

typedef struct { int low, high; } LUID;
typedef struct { int count; LUID luid; int attributes; } TOKEN_PRIVILEGES;

int OpenProcessToken(void *process, int access, int *token)
{
    fprintf(stderr, "advapi32 stand-in: OpenProcessToken(access %d)\n", access);
    *token = 1;
    return 1;
}

int LookupPrivilegeValueA(const char *system, const char *name, LUID *luid)
{
    fprintf(stderr, "advapi32 stand-in: LookupPrivilegeValueA(%s)\n", name ? name : "");
    luid->low = 19;
    luid->high = 0;
    return 1;
}

int AdjustTokenPrivileges(int token, int disable_all, TOKEN_PRIVILEGES *state, int length, TOKEN_PRIVILEGES *previous, int *returned)
{
    fprintf(stderr, "advapi32 stand-in: AdjustTokenPrivileges(%d privilege, attributes %d)\n", state->count, state->attributes);
    return 1;
}
