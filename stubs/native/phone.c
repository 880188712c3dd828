/* Stand-in for the phone's native API: where its state files live. */
#include "phone.h"
#include <stdarg.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

const char *phone_path(const char *name)
{
    static __thread char path[4096];
    const char *dir = getenv("PHONE_STATE_DIR");
    char base[4000];
    if (dir && *dir)
        snprintf(base, sizeof base, "%s", dir);
    else
        snprintf(base, sizeof base, "%s/.phone", getenv("HOME") ? getenv("HOME") : "/tmp");
    mkdir(base, 0755);
    snprintf(path, sizeof path, "%s/%s", base, name);
    return path;
}

void phone_record(const char *name, const char *fmt, ...)
{
    FILE *f = fopen(phone_path(name), "a");
    va_list ap;
    if (!f)
        return;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fputc('\n', f);
    fclose(f);
}
