/*
 * Stand-in for the Windows desktop's user32.dll and gdi32.dll, not the real thing: the members
 * that CMon.TB.Imaging.modImaging declares, over the X display the program runs on (Xvfb in the
 * tests). A window handle is an X window id; a bitmap handle is a libgdiplus bitmap, which
 * Mono's Bitmap.FromHbitmap clones. Mono finds this library through CMonTB.dll.config.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* libgdiplus, declared here since it ships no header. */
extern int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, unsigned char *scan0, void **bitmap);
extern int GdipDisposeImage(void *image);
extern int GdipBitmapSetPixel(void *bitmap, int x, int y, uint32_t argb);
#define PixelFormat32bppARGB 0x0026200A

typedef struct { int left, top, right, bottom; } RECT;

/* A memory device context: it only remembers the object selected into it. */
typedef struct { void *selected; } MemDC;

static Display *display;
static int x_error;

static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; x_error = 1; return 0; }

static Display *get_display(void)
{
    if (!display) display = XOpenDisplay(NULL);
    return display;
}

/* Runs X requests without letting an X error end the process; the caller checks x_error. */
static XErrorHandler begin_x(void) { x_error = 0; return XSetErrorHandler(ignore_error); }
static void end_x(XErrorHandler old) { XSync(display, False); XSetErrorHandler(old); }

intptr_t GetDesktopWindow(void)
{
    Display *d = get_display();
    return d ? (intptr_t)DefaultRootWindow(d) : 0;
}

intptr_t GetWindowDC(intptr_t hWnd) { return hWnd; }

intptr_t ReleaseDC(intptr_t hWnd, intptr_t hDC) { (void)hWnd; (void)hDC; return 1; }

intptr_t GetWindowRect(intptr_t hWnd, RECT *rect)
{
    Display *d = get_display();
    XWindowAttributes wa;
    Window child;
    int x = 0, y = 0;
    if (!d) return 0;
    XErrorHandler old = begin_x();
    int ok = XGetWindowAttributes(d, (Window)hWnd, &wa)
          && XTranslateCoordinates(d, (Window)hWnd, DefaultRootWindow(d), 0, 0, &x, &y, &child);
    end_x(old);
    if (!ok || x_error) return 0;
    rect->left = x;
    rect->top = y;
    rect->right = x + wa.width;
    rect->bottom = y + wa.height;
    return 1;
}

intptr_t CreateCompatibleDC(intptr_t hDC) { (void)hDC; return (intptr_t)calloc(1, sizeof(MemDC)); }

int DeleteDC(intptr_t hDC) { free((MemDC *)hDC); return 1; }

intptr_t SelectObject(intptr_t hDC, intptr_t hObject)
{
    MemDC *dc = (MemDC *)hDC;
    void *old = dc->selected;
    dc->selected = (void *)hObject;
    return (intptr_t)old;
}

intptr_t CreateCompatibleBitmap(intptr_t hDC, int nWidth, int nHeight)
{
    void *bitmap = NULL;
    (void)hDC;
    if (nWidth <= 0 || nHeight <= 0) return 0;
    if (GdipCreateBitmapFromScan0(nWidth, nHeight, 0, PixelFormat32bppARGB, NULL, &bitmap) != 0) return 0;
    return (intptr_t)bitmap;
}

int DeleteObject(intptr_t hObject) { return hObject && GdipDisposeImage((void *)hObject) == 0; }

/* Where a colour channel lies in an X pixel, worked out once for each image. */
typedef struct { unsigned long mask; int shift; unsigned long max; } Channel;

static Channel channel_of(unsigned long mask)
{
    Channel c = { mask, 0, mask };
    while (c.max && !(c.max & 1)) { c.max >>= 1; c.shift++; }
    return c;
}

static unsigned channel(unsigned long pixel, Channel c)
{
    return c.max ? (unsigned)(((pixel & c.mask) >> c.shift) * 255 / c.max) : 0;
}

/* Copies the source window's pixels into the bitmap selected into the destination context. */
int BitBlt(intptr_t hdcDest, int nXDest, int nYDest, int nWidth, int nHeight,
           intptr_t hdcSrc, int nXSrc, int nYSrc, int dwRop)
{
    Display *d = get_display();
    MemDC *dc = (MemDC *)hdcDest;
    (void)dwRop;
    if (!d || !dc || !dc->selected || nWidth <= 0 || nHeight <= 0) return 0;
    XErrorHandler old = begin_x();
    XImage *img = XGetImage(d, (Window)hdcSrc, nXSrc, nYSrc, nWidth, nHeight, AllPlanes, ZPixmap);
    end_x(old);
    if (!img) return 0;
    Channel red = channel_of(img->red_mask), green = channel_of(img->green_mask), blue = channel_of(img->blue_mask);
    for (int y = 0; y < nHeight; y++)
        for (int x = 0; x < nWidth; x++) {
            unsigned long p = XGetPixel(img, x, y);
            uint32_t argb = 0xFF000000u | channel(p, red) << 16 | channel(p, green) << 8 | channel(p, blue);
            GdipBitmapSetPixel(dc->selected, nXDest + x, nYDest + y, argb);
        }
    XDestroyImage(img);
    return 1;
}

static unsigned rd16(const unsigned char *p) { return p[0] | p[1] << 8; }
static uint32_t rd32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }

/*
 * Reads the first image of a .cur file (an uncompressed DIB of 1 or 32 bits a pixel) and makes
 * an X cursor of it: a pixel shows where the AND mask (or, at 32 bits, the alpha) lets it
 * through, black or white after its brightness. Returns 0 when the file can't be read.
 */
intptr_t LoadCursorFromFile(const char *fileName)
{
    Display *d = get_display();
    FILE *f = fopen(fileName, "rb");
    unsigned char *buf = NULL;
    long size;
    intptr_t cursor = 0;
    if (!d || !f) { if (f) fclose(f); return 0; }
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    if (size > 22 && (buf = malloc(size)) && fread(buf, 1, size, f) == (size_t)size
        && rd16(buf) == 0 && rd16(buf + 2) == 2 && rd16(buf + 4) > 0) {
        unsigned hotX = rd16(buf + 10), hotY = rd16(buf + 12);
        uint32_t offset = rd32(buf + 18);
        const unsigned char *bi = buf + offset;
        if (offset + 40 <= (uint32_t)size) {
            int w = (int)rd32(bi + 4), h = (int)rd32(bi + 8) / 2;
            unsigned bits = rd16(bi + 14), colors = rd32(bi + 32);
            if (bits == 1 && colors == 0) colors = 2;
            if (bits != 1) colors = 0;
            int xorStride = ((w * bits + 31) / 32) * 4, andStride = ((w + 31) / 32) * 4;
            const unsigned char *pal = bi + rd32(bi), *xorBits = pal + colors * 4;
            const unsigned char *andBits = xorBits + xorStride * h;
            int rowBytes = (w + 7) / 8;
            if (w > 0 && h > 0 && (bits == 1 || bits == 32) && rd32(bi + 16) == 0
                && andBits + andStride * h <= buf + size) {
                char *src = calloc(rowBytes * h, 1), *mask = calloc(rowBytes * h, 1);
                for (int y = 0; y < h; y++) {
                    int row = h - 1 - y; /* DIB rows are stored bottom-up */
                    for (int x = 0; x < w; x++) {
                        int shown, light;
                        if (bits == 1) {
                            int idx = (xorBits[row * xorStride + x / 8] >> (7 - x % 8)) & 1;
                            const unsigned char *c = pal + idx * 4;
                            shown = !((andBits[row * andStride + x / 8] >> (7 - x % 8)) & 1);
                            light = c[0] + c[1] + c[2] > 3 * 127;
                        } else {
                            const unsigned char *c = xorBits + row * xorStride + x * 4;
                            shown = c[3] > 127;
                            light = c[0] + c[1] + c[2] > 3 * 127;
                        }
                        if (shown) mask[y * rowBytes + x / 8] |= 1 << (x % 8);
                        if (shown && !light) src[y * rowBytes + x / 8] |= 1 << (x % 8);
                    }
                }
                XErrorHandler old = begin_x();
                Window root = DefaultRootWindow(d);
                Pixmap ps = XCreateBitmapFromData(d, root, src, w, h);
                Pixmap pm = XCreateBitmapFromData(d, root, mask, w, h);
                XColor black = {0}, white = {0};
                white.red = white.green = white.blue = 0xFFFF;
                black.flags = white.flags = DoRed | DoGreen | DoBlue;
                Cursor c = XCreatePixmapCursor(d, ps, pm, &black, &white,
                                               hotX < (unsigned)w ? hotX : 0, hotY < (unsigned)h ? hotY : 0);
                XFreePixmap(d, ps);
                XFreePixmap(d, pm);
                end_x(old);
                if (!x_error) cursor = (intptr_t)c;
                free(src);
                free(mask);
            }
        }
    }
    free(buf);
    fclose(f);
    return cursor;
}
