/* Stand-in for the Windows shell and desktop (shell32, user32, kernel32), not a rebuild of them:
 * only the functions and messages that MelreVel calls. Icons are blank libgdiplus bitmaps; the
 * desktop's icons are the entries of $HOME/Desktop, laid out in fixed cells, and the desktop's
 * "process" is this one. Mono reaches it through the dllmap in MelreVel.dll.config. */
#define _GNU_SOURCE
#include <dirent.h>
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

/* libgdiplus ships no headers: the three calls used, as it exports them. */
typedef struct { uint32_t version; void *callback; int32_t suppressThread, suppressCodecs; } GdiplusStartupInput;
int GdiplusStartup(uintptr_t *token, const GdiplusStartupInput *input, void *output);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
int GdipDisposeImage(void *image);

typedef struct { void *hIcon; int32_t iIcon, dwAttributes; char szDisplayName[260], szTypeName[80]; } SHFILEINFOA;

#define SHGFI_SMALLICON 0x1
#define SHGFI_ICON 0x100
#define PixelFormat32bppARGB 0x26200A

/* Like Windows, a process holds at most 10000 icons at a time; past that, no icon is made. */
#define ICON_QUOTA 10000
static int icons;

uintptr_t SHGetFileInfoA(const char *path, uint32_t attributes, SHFILEINFOA *info, uint32_t size, uint32_t flags)
{
    static uintptr_t token;
    GdiplusStartupInput input = { 1, NULL, 0, 0 };
    int side = (flags & SHGFI_SMALLICON) ? 16 : 32;
    if (path == NULL) return 0;
    if (flags & SHGFI_ICON) {
        if (icons >= ICON_QUOTA || (!token && GdiplusStartup(&token, &input, NULL) != 0)) return 0;
        if (GdipCreateBitmapFromScan0(side, side, 0, PixelFormat32bppARGB, NULL, &info->hIcon) != 0) return 0;
        icons++;
    }
    return 1;
}

int32_t DestroyIcon(void *icon)
{
    if (icon == NULL || GdipDisposeImage(icon) != 0) return 0;
    icons--;
    return 1;
}

/* The three windows that lead to the desktop's list view; a window's handle is its index + 1. */
static const struct { intptr_t parent; const char *cls, *name; } windows[] = {
    { 0, "Progman", "Program Manager" }, { 1, "SHELLDLL_DefView", NULL }, { 2, "SysListView32", "FolderView" } };
#define LISTVIEW 3

intptr_t FindWindowEx(intptr_t parent, intptr_t after, const char *cls, const char *name)
{
    for (int i = 0; i < 3; i++)
        if (windows[i].parent == parent && cls && strcmp(cls, windows[i].cls) == 0
            && (!name || !windows[i].name || strcmp(name, windows[i].name) == 0))
            return i + 1;
    return 0;
}

intptr_t FindWindow(const char *cls, const char *name) { return FindWindowEx(0, 0, cls, name); }

uint32_t GetWindowThreadProcessId(intptr_t hwnd, uint32_t *pid)
{
    if (hwnd < 1 || hwnd > LISTVIEW) return 0;
    if (pid) *pid = getpid();
    return getpid();
}

/* The desktop's process is this one: its handle is its id, and its memory this process's. */
intptr_t OpenProcess(uint32_t access, int32_t inherit, uint32_t pid) { return pid == (uint32_t)getpid() ? pid : 0; }

int32_t CloseHandle(intptr_t handle) { return handle != 0; }

/* The block's first word keeps the mapped length for VirtualFreeEx. */
void *VirtualAllocEx(intptr_t process, void *address, uint32_t size, uint32_t type, uint32_t protect)
{
    size_t *block;
    if (process != getpid()) return NULL;
    block = mmap(NULL, size + sizeof *block, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
    if (block == MAP_FAILED) return NULL;
    *block = size + sizeof *block;
    return block + 1;
}

int32_t VirtualFreeEx(intptr_t process, void *address, uint32_t size, uint32_t type)
{
    size_t *block = (size_t *)address - 1;
    return address && munmap(block, *block) == 0;
}

int32_t WriteProcessMemory(intptr_t process, void *base, const void *buffer, int32_t size, uint32_t *written)
{
    memcpy(base, buffer, size);
    *written = size;
    return 1;
}

int32_t ReadProcessMemory(intptr_t process, const void *base, void *buffer, int32_t size, uint32_t *read)
{
    memcpy(buffer, base, size);
    *read = size;
    return 1;
}

/* The desktop's list view: the entries of $HOME/Desktop, hidden ones left out, sorted by name,
 * in fixed cells from the top left, down each column of a 1024-pixel-high desktop (xvfb-run's
 * screen), then across. */
typedef struct { int32_t mask, iItem, iSubItem, state, stateMask; uint16_t *pszText; int32_t cchTextMax, iImage;
                 intptr_t lParam; int32_t iIndent, iGroupId, cColumns; uint32_t *puColumns; } LVITEMW;
typedef struct { int32_t x, y; } POINT;
typedef struct { int32_t left, top, right, bottom; } RECT;

#define LVM_GETITEMCOUNT 0x1004
#define LVM_GETITEMRECT 0x100E
#define LVM_GETITEMPOSITION 0x1010
#define LVM_GETITEMW 0x104B
#define LVIF_TEXT 0x1
#define LVIR_ICON 1
#define LVIR_LABEL 2
#define CELL_W 75
#define CELL_H 100
#define ICON_H 48
#define ROWS (1024 / CELL_H)

static struct dirent **items;
static int count;

static int visible(const struct dirent *entry) { return entry->d_name[0] != '.'; }
static int by_name(const struct dirent **a, const struct dirent **b) { return strcasecmp((*a)->d_name, (*b)->d_name); }

static void read_desktop(void)
{
    char dir[4096];
    while (count > 0) free(items[--count]);
    free(items);
    items = NULL;
    snprintf(dir, sizeof dir, "%s/Desktop", getenv("HOME") ? getenv("HOME") : "");
    count = scandir(dir, &items, visible, by_name);
    if (count < 0) count = 0;
}

/* The name as UTF-16 at pszText: at most cchTextMax characters with the closing null. */
static int32_t get_text(const char *name, LVITEMW *item)
{
    char *in = (char *)name, *out = (char *)item->pszText;
    size_t in_left = strlen(name), out_left;
    iconv_t utf16;
    if (!(item->mask & LVIF_TEXT) || item->cchTextMax < 1) return 1;
    out_left = (item->cchTextMax - 1) * 2;
    if ((utf16 = iconv_open("UTF-16LE", "UTF-8")) == (iconv_t)-1) return 0;
    iconv(utf16, &in, &in_left, &out, &out_left);
    iconv_close(utf16);
    memset(out, 0, 2);
    return 1;
}

int32_t SendMessage(intptr_t hwnd, uint32_t msg, int32_t wparam, intptr_t lparam)
{
    void *data = (void *)lparam;
    int32_t x = wparam / ROWS * CELL_W, y = wparam % ROWS * CELL_H, kind;
    if (hwnd != LISTVIEW) return 0;
    if (msg == LVM_GETITEMCOUNT) {
        read_desktop();
        return count;
    }
    if (wparam < 0 || wparam >= count) return 0;
    switch (msg) {
    case LVM_GETITEMW:
        return get_text(items[wparam]->d_name, data);
    case LVM_GETITEMPOSITION:
        *(POINT *)data = (POINT){ x, y };
        return 1;
    case LVM_GETITEMRECT:
        kind = ((RECT *)data)->left;
        *(RECT *)data = (RECT){ x, kind == LVIR_LABEL ? y + ICON_H : y, x + CELL_W, kind == LVIR_ICON ? y + ICON_H : y + CELL_H };
        return 1;
    }
    return 0; /* LVM_GETITEMSTATE among them: the stand-in's icons are never selected, focused, cut or drop targets. */
}
