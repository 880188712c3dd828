/* Stand-in for coredll's dial-up (RAS) calls. The open connections are the lines of the state
 * file "ras", one connection name a line: a person adds lines to open connections. */
#include "phone.h"
#include <errno.h>
#include <stdint.h>
#include <string.h>

#define ERROR_BUFFER_TOO_SMALL 603
#define MAX_CONN 64

/* Reads the open connection names; returns how many. */
static int read_connections(char names[MAX_CONN][256])
{
    FILE *f = fopen(phone_path("ras"), "r");
    int n = 0;
    if (!f)
        return 0;
    while (n < MAX_CONN && fgets(names[n], 256, f)) {
        names[n][strcspn(names[n], "\r\n")] = 0;
        if (names[n][0])
            n++;
    }
    fclose(f);
    return n;
}

/* A connection's handle is a hash of its name, so it stays valid when others hang up. */
static intptr_t handle_of(const char *name)
{
    uintptr_t h = 5381;
    while (*name)
        h = h * 33 + (unsigned char)*name++;
    return (intptr_t)(h | 1);
}

/* RASCONN as the caller lays it out: dwSize, hrasconn, then the entry name (UTF-16 or 8-bit,
 * told apart by the room that dwSize leaves for it). */
unsigned int RasEnumConnections(unsigned char *conns, int *cb, int *count)
{
    char names[MAX_CONN][256];
    int n = read_connections(names), i, size = *(int *)conns;
    size_t off = sizeof(intptr_t) * 2, room = size - off;
    *count = n;
    if (*cb < n * size) {
        *cb = n * size;
        return ERROR_BUFFER_TOO_SMALL;
    }
    for (i = 0; i < n; i++) {
        unsigned char *c = conns + (size_t)i * size;
        size_t k, len = strlen(names[i]);
        memset(c, 0, size);
        *(int *)c = size;
        *(intptr_t *)(c + sizeof(intptr_t)) = handle_of(names[i]);
        if (room >= 42) {
            for (k = 0; k < len && k < room / 2 - 1; k++)
                ((uint16_t *)(c + off))[k] = (unsigned char)names[i][k];
        } else {
            memcpy(c + off, names[i], len < room - 1 ? len : room - 1);
        }
    }
    return 0;
}

/* Closes the connection: its line leaves the state file. */
unsigned int RasHangUp(intptr_t conn)
{
    char names[MAX_CONN][256];
    int n = read_connections(names), i;
    FILE *f = fopen(phone_path("ras"), "w");
    if (!f)
        return (unsigned int)errno;
    for (i = 0; i < n; i++)
        if (handle_of(names[i]) != conn)
            fprintf(f, "%s\n", names[i]);
    fclose(f);
    return 0;
}
