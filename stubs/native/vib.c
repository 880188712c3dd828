/* Stand-in for aygshell's SndOpen / SndPlayAsync and coredll's keybd_event. The speaker and the
 * keyboard are plain: each sound file played is a line of the state file "played" (the file name
 * as the program gave it), each key a line of "keys" ("0x76 down", "0x76 up"). */
#include "phone.h"
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define KEYEVENTF_KEYUP 2

/* The sound's handle is its own copy of the file name. */
int SndOpen(const char *file, intptr_t *sound)
{
    *sound = (intptr_t)strdup(file ? file : "");
    return 0;
}

int SndPlayAsync(intptr_t sound, unsigned int flags)
{
    if (!sound)
        return -1;
    phone_record("played", "%s", (const char *)sound);
    return 0;
}

void keybd_event(unsigned char vk, unsigned char scan, int flags, int extra)
{
    phone_record("keys", "0x%02x %s", vk, (flags & KEYEVENTF_KEYUP) ? "up" : "down");
}
