/* Stand-in for the Windows PowrProf library (PowrProf.dll): SetSuspendState only reports on
 * stderr what it was asked and answers success. Nothing suspends this machine. */
#include <stdio.h>

int SetSuspendState(int hibernate, int force, int disable_wake)
{
    fprintf(stderr, "PowrProf stand-in: SetSuspendState(%d, %d, %d)\n", hibernate, force, disable_wake);
    return 1;
}
