/* Stand-in for the Windows shell's SHGetFileInfo (shell32.dll), which IconHelper.GetIcon calls for
 * every file added to the console's list. It answers every request with a blank 16x16 icon:
 * a GDI+ bitmap made through Mono's libgdiplus, the handle that Mono's Icon.FromHandle takes. */
#include <dlfcn.h>
#include <stdint.h>
#include <string.h>

typedef int (*create_fn)(int, int, int, int, void *, void **);
typedef int (*set_pixel_fn)(void *, int, int, uint32_t);

typedef struct {
    void *hIcon;
    int iIcon;
    unsigned int dwAttributes;
    char szDisplayName[260];
    char szTypeName[80];
} SHFILEINFO;

#define PIXEL_FORMAT_32BPP_ARGB 0x26200A
#define SHGFI_ICON 0x100

int SHGetFileInfo(const char *path, int attributes, SHFILEINFO *info, int size, int flags)
{
    void *gdi = dlopen("libgdiplus.so.0", RTLD_LAZY);
    create_fn create;
    set_pixel_fn set_pixel;
    void *bitmap = NULL;
    int x, y;
    (void)attributes; (void)size;
    if (!info || !gdi) return 0;
    memset(info, 0, sizeof(SHFILEINFO));
    if (!(flags & SHGFI_ICON)) return 1;
    create = (create_fn)dlsym(gdi, "GdipCreateBitmapFromScan0");
    set_pixel = (set_pixel_fn)dlsym(gdi, "GdipBitmapSetPixel");
    if (!create || !set_pixel || create(16, 16, 0, PIXEL_FORMAT_32BPP_ARGB, NULL, &bitmap) != 0) return 0;
    for (y = 0; y < 16; y++)
        for (x = 0; x < 16; x++)
            set_pixel(bitmap, x, y, 0xFFFFFFFFu);
    info->hIcon = bitmap;
    strncpy(info->szDisplayName, path ? path : "", sizeof(info->szDisplayName) - 1);
    return 1;
}
