/* Stand-in for Windows' ole32.dll, for running the program under Mono: CoCreateInstance makes the
 * shell's Active Desktop object, which keeps a wallpaper and saves it into the desktop's state. */
#include <iconv.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include "state.h"

#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_OUTOFMEMORY ((HRESULT)0x8007000E)
#define REGDB_E_CLASSNOTREG ((HRESULT)0x80040154)
#define AD_APPLY_SAVE 1
/* IUnknown's three methods, then IActiveDesktop's nineteen in the order Main.vb declares them. */
#define ACTIVE_DESKTOP_SLOTS 22

typedef struct {
    uint32_t data1;
    uint16_t data2, data3;
    uint8_t data4[8];
} GUID;

static const GUID CLSID_ActiveDesktop = { 0x75048700, 0xEF1F, 0x11D0, { 0x98, 0x88, 0x00, 0x60, 0x97, 0xDE, 0xAC, 0xF9 } };
static const GUID IID_IActiveDesktop = { 0xF490EB00, 0x1240, 0x11D1, { 0x98, 0x88, 0x00, 0x60, 0x97, 0xDE, 0xAC, 0xF9 } };
static const GUID IID_IUnknown = { 0x00000000, 0x0000, 0x0000, { 0xC0, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x46 } };

typedef struct {
    void *const *vtable;
    unsigned references;
    char *wallpaper;
} ActiveDesktop;

static int is_active_desktop(const GUID *iid)
{
    return memcmp(iid, &IID_IActiveDesktop, sizeof *iid) == 0 || memcmp(iid, &IID_IUnknown, sizeof *iid) == 0;
}

static HRESULT query_interface(ActiveDesktop *self, const GUID *iid, void **object)
{
    if (!is_active_desktop(iid)) {
        *object = NULL;
        return E_NOINTERFACE;
    }
    self->references++;
    *object = self;
    return S_OK;
}

static unsigned add_ref(ActiveDesktop *self)
{
    return ++self->references;
}

static unsigned release(ActiveDesktop *self)
{
    unsigned references = --self->references;

    if (references == 0) {
        free(self->wallpaper);
        free(self);
    }
    return references;
}

/* Mono calls a method declared As IntPtr without PreserveSig as HRESULT method(this, its
 * arguments..., IntPtr *result). */
static HRESULT apply_changes(ActiveDesktop *self, int flags, intptr_t *result)
{
    const char *key = "Wallpaper";

    *result = 0;
    if ((flags & AD_APPLY_SAVE) && self->wallpaper)
        return state_write(&key, (const char *const *)&self->wallpaper, 1);
    return S_OK;
}

static HRESULT set_wallpaper(ActiveDesktop *self, const uint16_t *path, int reserved, intptr_t *result)
{
    size_t units = 0, in_left, out_left;
    char *in = (char *)path, *out;
    iconv_t utf8 = iconv_open("UTF-8", "UTF-16LE");

    (void)reserved;
    *result = 0;
    if (utf8 == (iconv_t)-1)
        return E_FAIL;
    while (path[units])
        units++;
    in_left = units * 2;
    out_left = units * 3;
    free(self->wallpaper);
    self->wallpaper = out = calloc(out_left + 1, 1);
    if (out)
        iconv(utf8, &in, &in_left, &out, &out_left);
    iconv_close(utf8);
    return self->wallpaper ? S_OK : E_OUTOFMEMORY;
}

static HRESULT not_implemented(void)
{
    return E_NOTIMPL;
}

static void *const active_desktop_vtable[ACTIVE_DESKTOP_SLOTS] = {
    [0 ... ACTIVE_DESKTOP_SLOTS - 1] = (void *)not_implemented,
    [0] = (void *)query_interface,
    [1] = (void *)add_ref,
    [2] = (void *)release,
    [3] = (void *)apply_changes,
    [5] = (void *)set_wallpaper,
};

HRESULT CoCreateInstance(const GUID *clsid, void *outer, int context, const GUID *iid, void **object)
{
    ActiveDesktop *desktop;

    (void)outer, (void)context;
    *object = NULL;
    if (memcmp(clsid, &CLSID_ActiveDesktop, sizeof *clsid) != 0)
        return REGDB_E_CLASSNOTREG;
    if (!is_active_desktop(iid))
        return E_NOINTERFACE;
    desktop = calloc(1, sizeof *desktop);
    if (!desktop)
        return E_OUTOFMEMORY;
    desktop->vtable = active_desktop_vtable;
    desktop->references = 1;
    *object = desktop;
    return S_OK;
}
