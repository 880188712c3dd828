/* Stand-in for coredll's named events and window messages, recorded for a run to read:
 *   CreateEvent/EventModify/CloseHandle: each EventModify appends "<event name> pulse|reset|set"
 *   to the state file "events" (1 pulse, 2 reset, 3 set, as on the phone);
 *   PostMessage appends "0x<window> 0x<message> <wParam> <lParam>" to the state file "messages". */
#include "phone.h"
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define EVENT_BASE 0x40000
#define MAX_EVENTS 64
#define ERROR_INVALID_HANDLE 6

static char *events[MAX_EVENTS];

intptr_t CreateEvent(void *attributes, int manualReset, int initialState, const char *name)
{
    int i;
    for (i = 0; i < MAX_EVENTS; i++)
        if (!events[i]) {
            events[i] = strdup(name ? name : "");
            errno = 0;
            return EVENT_BASE + i;
        }
    errno = ENOMEM;
    return 0;
}

static char *event_of(intptr_t handle)
{
    intptr_t i = handle - EVENT_BASE;
    return i >= 0 && i < MAX_EVENTS ? events[i] : NULL;
}

int EventModify(intptr_t handle, int function)
{
    static const char *names[] = {"?", "pulse", "reset", "set"};
    char *name = event_of(handle);
    if (!name || function < 1 || function > 3) {
        errno = ERROR_INVALID_HANDLE;
        return 0;
    }
    phone_record("events", "%s %s", name, names[function]);
    errno = 0;
    return 1;
}

int CloseHandle(intptr_t handle)
{
    char *name = event_of(handle);
    if (!name) {
        errno = ERROR_INVALID_HANDLE;
        return 0;
    }
    free(name);
    events[handle - EVENT_BASE] = NULL;
    errno = 0;
    return 1;
}

int PostMessage(int window, int message, int wParam, int lParam)
{
    phone_record("messages", "0x%x 0x%x %d %d", (unsigned)window, (unsigned)message, wParam, lParam);
    return 1;
}
