/* Stand-in for Windows' user32.dll, built as libuser32.so for Mono. It models only what
 * SysMenuOptions.RemoveCloseButton calls: GetSystemMenu, GetMenuItemCount, RemoveMenu and
 * DrawMenuBar. Each window gets one system menu of the usual seven items (Restore, Move, Size,
 * Minimize, Maximize, a separator and Close); removal by position takes an item away. */
#include <stdint.h>

#define MAX_MENUS 256
#define SYSTEM_MENU_ITEMS 7
#define MF_BYPOSITION 0x400

static struct { intptr_t window; int count; } menus[MAX_MENUS];
static int used;

static int find_menu(intptr_t window)
{
    for (int i = 0; i < used; i++)
        if (menus[i].window == window)
            return i;
    return -1;
}

/* A handle is the menu's index plus one, so 0 stays "no menu". */
intptr_t GetSystemMenu(intptr_t hWnd, int bRevert)
{
    int i = find_menu(hWnd);
    if (i < 0) {
        if (used == MAX_MENUS)
            return 0;
        i = used++;
        menus[i].window = hWnd;
        menus[i].count = SYSTEM_MENU_ITEMS;
    }
    if (bRevert) {
        menus[i].count = SYSTEM_MENU_ITEMS;
        return 0;
    }
    return i + 1;
}

int GetMenuItemCount(intptr_t hMenu)
{
    if (hMenu < 1 || hMenu > used)
        return -1;
    return menus[hMenu - 1].count;
}

int RemoveMenu(intptr_t hMenu, uint32_t uPosition, uint32_t uFlags)
{
    if (hMenu < 1 || hMenu > used || !(uFlags & MF_BYPOSITION))
        return 0;
    if (uPosition >= (uint32_t)menus[hMenu - 1].count)
        return 0;
    menus[hMenu - 1].count--;
    return 1;
}

int DrawMenuBar(intptr_t hWnd)
{
    (void)hWnd;
    return 1;
}
