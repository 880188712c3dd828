/* Stand-in for the phone's sound settings:
 *   waveOutSetVolume keeps the wave device's volume as "0x<volume>" in the state file "wavevolume";
 *   aygshell's SndSetSound/SndGetSound keep the ringer in the state file "ringer": its sound type
 *   (0 on, 1 file, 2 vibrate, 3 none, with the name after it), then the sound file's path and
 *   display name, one a line. A missing file reads as ringer on.
 * SNDFILEINFO is laid out as Mono marshals the callers' structure: two 260-byte 8-bit strings,
 * then the int type. */
#include "phone.h"
#include <errno.h>
#include <stdlib.h>
#include <string.h>

typedef struct {
    char path[260];
    char display[260];
    int type;
} SNDFILEINFO;

int waveOutSetVolume(void *device, unsigned int volume)
{
    FILE *f = fopen(phone_path("wavevolume"), "w");
    if (!f)
        return 1;
    fprintf(f, "0x%08x\n", volume);
    fclose(f);
    return 0;
}

int SndSetSound(int event, const SNDFILEINFO *info, int suppressUI)
{
    static const char *types[] = {"on", "file", "vibrate", "none"};
    FILE *f = fopen(phone_path("ringer"), "w");
    if (!f)
        return errno;
    fprintf(f, "%d %s\n%.260s\n%.260s\n", info->type,
            info->type >= 0 && info->type <= 3 ? types[info->type] : "?", info->path, info->display);
    fclose(f);
    return 0;
}

static void read_line(FILE *f, char *to, size_t size)
{
    if (!fgets(to, (int)size, f))
        to[0] = 0;
    to[strcspn(to, "\r\n")] = 0;
}

int SndGetSound(int event, SNDFILEINFO *info)
{
    char line[300];
    FILE *f = fopen(phone_path("ringer"), "r");
    memset(info, 0, sizeof *info);
    if (!f)
        return 0;
    read_line(f, line, sizeof line);
    info->type = atoi(line);
    read_line(f, info->path, sizeof info->path);
    read_line(f, info->display, sizeof info->display);
    fclose(f);
    return 0;
}
