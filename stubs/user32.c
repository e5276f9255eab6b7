/* Stand-in for user32's LoadKeyboardLayout, as Go9Hotkey calls it: the handle is the layout id
 * read as hexadecimal, e.g. "E0200404" gives 0xE0200404. Nothing is loaded. */
#include <stdlib.h>

unsigned int LoadKeyboardLayout(const char *klid, unsigned int flags)
{
    (void)flags;
    return klid ? (unsigned int)strtoul(klid, NULL, 16) : 0;
}
