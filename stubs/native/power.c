/* Stand-in for coredll's power calls: a request is recorded, not acted on. Each call appends a
 * line to the state file "power":
 *   SetSystemPowerState 0x<state flags> 0x<options> [<state name>]
 *   SetDevicePower <device> <flags> D<0-4>                                               */
#include "phone.h"
#include <errno.h>

int SetSystemPowerState(const char *name, unsigned int flags, unsigned int options)
{
    phone_record("power", "SetSystemPowerState 0x%08x 0x%x%s%s", flags, options,
                 name ? " " : "", name ? name : "");
    errno = 0;
    return 0;
}

int SetDevicePower(const char *device, unsigned int flags, int state)
{
    phone_record("power", "SetDevicePower %s %u D%d", device ? device : "", flags, state);
    errno = 0;
    return 0;
}
