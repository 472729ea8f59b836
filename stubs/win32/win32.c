/* Stand-in for the Windows DLL entries that PosSync calls (user32 FindWindow and SetParent,
 * kernel32 SetLocalTime), which Mono on Linux cannot load. There is no desktop shell window
 * here, so FindWindow and SetParent return NULL; this machine's clock is never changed, so
 * SetLocalTime returns FALSE. PosSync.exe.config beside this file maps the DLL names here. */
#include <stddef.h>

void *FindWindow(const void *class_name, const void *window_name) { return NULL; }
void *SetParent(void *child, void *new_parent) { return NULL; }
int SetLocalTime(const void *system_time) { return 0; }
