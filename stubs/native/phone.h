/* Stand-in for the phone's native API (coredll.dll, aygshell.dll): shared helpers.
 * The state a person can set or read is kept as plain files in the folder $PHONE_STATE_DIR
 * (default $HOME/.phone); see the README. */
#ifndef PHONE_H
#define PHONE_H
#include <stdio.h>

/* Full path of a state file; the folder is created when missing. */
const char *phone_path(const char *name);
/* Appends one line to a state file (a record of what the phone was asked to do). */
void phone_record(const char *name, const char *fmt, ...);
#endif
