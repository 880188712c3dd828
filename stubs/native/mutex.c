/* Stand-in for coredll's named mutexes across processes: each name is a lock file under the
 * state folder's "mutex" folder. A process that holds a handle keeps a shared lock on it; a name
 * that another process holds leaves last error 183 (ERROR_ALREADY_EXISTS). */
#include "phone.h"
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_ALREADY_EXISTS 183

intptr_t CreateMutex(void *attributes, int initialOwner, const char *name)
{
    char file[4096];
    int fd, existed;
    mkdir(phone_path("mutex"), 0755);
    snprintf(file, sizeof file, "%s/%s", phone_path("mutex"), name ? name : "");
    fd = open(file, O_RDWR | O_CREAT, 0644);
    if (fd < 0)
        return 0;
    existed = flock(fd, LOCK_EX | LOCK_NB) != 0;
    flock(fd, LOCK_SH);
    errno = existed ? ERROR_ALREADY_EXISTS : 0;
    return fd + 1;
}

/* Gives up ownership; the name stays taken while the handle is open. */
int ReleaseMutex(intptr_t mutex)
{
    errno = 0;
    return mutex > 0;
}
