/* Stand-in for winmm's mciSendStringA (declared in Mario.vb as mciSendString): the sound card is a
   device, so each command string is written on a line of its own to standard error and 0 (no
   error) is returned. Built as libwinmm.so. */
#include <stdio.h>

int mciSendStringA(const char *command, char *returnString, int returnLength, int callback)
{
    fprintf(stderr, "%s\n", command ? command : "");
    fflush(stderr);
    return 0;
}
