/*
 * Stands in for GetSystemMenu and EnableMenuItem of user32.dll as DVD_Protection calls them
 * (CloseButton.cs greys or restores a form's close item). Each window gets a window menu with the
 * default items, whose states these calls keep and report; the window itself is left as it is.
 */
#include <stdint.h>
#include <string.h>

#define MAX_WINDOWS 64
#define MF_BYPOSITION 0x400
#define MF_STATES 3 /* MF_GRAYED | MF_DISABLED */

/* SC_RESTORE, SC_MOVE, SC_SIZE, SC_MINIMIZE, SC_MAXIMIZE, SC_CLOSE */
static const int default_items[] = { 0xF120, 0xF010, 0xF000, 0xF020, 0xF030, 0xF060 };
#define ITEMS (int)(sizeof default_items / sizeof default_items[0])

struct menu { void *window; int state[ITEMS]; };
static struct menu menus[MAX_WINDOWS];

/* With bRevert the window's menu goes back to its default and, as in Windows, NULL is returned. */
void *GetSystemMenu(void *window, int32_t revert)
{
    int i, free_slot = -1;
    for (i = 0; i < MAX_WINDOWS; i++) {
        if (menus[i].window == window) break;
        if (!menus[i].window && free_slot < 0) free_slot = i;
    }
    if (i == MAX_WINDOWS) {
        if (free_slot < 0) return NULL;
        i = free_slot;
        menus[i].window = window;
        memset(menus[i].state, 0, sizeof menus[i].state);
    }
    if (revert) { memset(menus[i].state, 0, sizeof menus[i].state); return NULL; }
    return &menus[i];
}

/* Returns the item's previous state, or -1 when the menu or item does not exist. */
int32_t EnableMenuItem(void *menu, int32_t item, int32_t enable)
{
    struct menu *m = menu;
    int i = -1, previous;
    if (!m || m < menus || m >= menus + MAX_WINDOWS || !m->window) return -1;
    if (enable & MF_BYPOSITION) i = item >= 0 && item < ITEMS ? item : -1;
    else for (i = ITEMS - 1; i >= 0 && default_items[i] != item; i--) {}
    if (i < 0) return -1;
    previous = m->state[i];
    m->state[i] = enable & MF_STATES;
    return previous;
}
