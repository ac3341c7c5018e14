/*
 * Stand-in for the Windows capture driver (avicap32.dll) and for the user32 calls that Form1
 * makes on its capture window, for running the program under Mono. It is no capture device:
 * device i is the i-th .bmp file named in the colon-separated list AVICAP32_FRAMES, and its
 * capture window is a plain X11 child window that shows that file's picture.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

#define WS_VISIBLE 0x10000000
#define WM_CAP_DRIVER_CONNECT 0x40A
#define WM_CAP_DRIVER_DISCONNECT 0x40B
#define WM_CAP_EDIT_COPY 0x41E
#define WM_CAP_DLG_VIDEOFORMAT 0x429
#define WM_CAP_DLG_VIDEOSOURCE 0x42A
#define WM_CAP_SET_PREVIEW 0x432
#define WM_CAP_SET_PREVIEWRATE 0x434
#define WM_CAP_SET_SCALE 0x435
#define WM_CAP_GET_STATUS 0x436
#define MAX_WINDOWS 16

/* The first fields of Form1's CAPSTATUS, in its order. */
struct capstatus {
    int uiImageWidth, uiImageHeight, fLiveWindow, fOverlayWindow, fScale;
};

struct capwindow {
    Window win;
    int width, height;
    int device;            /* -1 when no device is connected */
    char name[256];
    unsigned char *file;   /* the BMP file's bytes */
    long filesize;
    unsigned int *pixels;  /* the frame as 0x00RRGGBB, top row first */
    int frameWidth, frameHeight, bitCount;
    int scale, preview;
};

static Display *display;
static struct capwindow windows[MAX_WINDOWS];

/* Copies the path of device i from AVICAP32_FRAMES into path; 0 when there is no such device. */
static int frame_path(int i, char *path, size_t size)
{
    const char *list = getenv("AVICAP32_FRAMES");
    const char *end;
    size_t len;

    if (list == NULL || *list == '\0' || i < 0)
        return 0;
    for (; i > 0; i--) {
        list = strchr(list, ':');
        if (list == NULL)
            return 0;
        list++;
    }
    end = strchr(list, ':');
    len = end ? (size_t)(end - list) : strlen(list);
    if (len == 0 || len >= size)
        return 0;
    memcpy(path, list, len);
    path[len] = '\0';
    return 1;
}

/* Writes the file's name without folder and extension, NUL-terminated, leaving the rest of name as it was. */
static void device_name(const char *path, char *name, size_t size)
{
    const char *base = strrchr(path, '/') ? strrchr(path, '/') + 1 : path;
    const char *dot = strrchr(base, '.');
    size_t len = dot != NULL && dot != base ? (size_t)(dot - base) : strlen(base);

    if (size == 0)
        return;
    if (len >= size)
        len = size - 1;
    memcpy(name, base, len);
    name[len] = '\0';
}

static struct capwindow *find_window(int hwnd)
{
    int i;

    for (i = 0; i < MAX_WINDOWS; i++)
        if (hwnd != 0 && windows[i].win == (Window)hwnd)
            return &windows[i];
    return NULL;
}

static unsigned int read_le(const unsigned char *p, int bytes)
{
    unsigned int value = 0;

    while (bytes-- > 0)
        value = (value << 8) | p[bytes];
    return value;
}

static void disconnect(struct capwindow *cw)
{
    free(cw->file);
    free(cw->pixels);
    cw->file = NULL;
    cw->pixels = NULL;
    cw->device = -1;
}

/* Reads an uncompressed 24- or 32-bit BMP file into the window's frame; 0 when it can't. */
static int load_frame(struct capwindow *cw, const char *path)
{
    FILE *f = fopen(path, "rb");
    unsigned char *data;
    long size;
    int width, height, bits, stride, x, y;
    unsigned int offset;

    if (f == NULL)
        return 0;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    data = size > 54 ? malloc(size) : NULL;
    if (data == NULL || fread(data, 1, size, f) != (size_t)size) {
        free(data);
        fclose(f);
        return 0;
    }
    fclose(f);
    offset = read_le(data + 10, 4);
    width = (int)read_le(data + 18, 4);
    height = (int)read_le(data + 22, 4);
    bits = (int)read_le(data + 28, 2);
    stride = ((width * bits / 8) + 3) & ~3;
    if (data[0] != 'B' || data[1] != 'M' || (bits != 24 && bits != 32) || read_le(data + 30, 4) != 0
        || width <= 0 || height == 0 || (long)offset + (long)stride * abs(height) > size) {
        free(data);
        return 0;
    }
    disconnect(cw);
    cw->file = data;
    cw->filesize = size;
    cw->frameWidth = width;
    cw->frameHeight = abs(height);
    cw->bitCount = bits;
    cw->pixels = malloc(sizeof(unsigned int) * width * cw->frameHeight);
    for (y = 0; y < cw->frameHeight; y++) {
        /* Rows are stored bottom-up unless the height is negative. */
        const unsigned char *row = data + offset + (long)stride * (height > 0 ? cw->frameHeight - 1 - y : y);
        for (x = 0; x < width; x++) {
            const unsigned char *p = row + x * (bits / 8);
            cw->pixels[y * width + x] = ((unsigned int)p[2] << 16) | (p[1] << 8) | p[0];
        }
    }
    return 1;
}

/* Shows the frame, or a black window when no preview runs, as the window's background. */
static void redraw(struct capwindow *cw)
{
    int screen = DefaultScreen(display);
    unsigned int *buffer;
    XImage *image;
    Pixmap pixmap;
    GC gc;
    int x, y;

    if (!cw->preview || cw->pixels == NULL) {
        XSetWindowBackground(display, cw->win, BlackPixel(display, screen));
        XClearWindow(display, cw->win);
        XSync(display, False);
        return;
    }
    buffer = calloc((size_t)cw->width * cw->height, sizeof(unsigned int));
    for (y = 0; y < cw->height; y++)
        for (x = 0; x < cw->width; x++) {
            if (cw->scale)
                buffer[y * cw->width + x] = cw->pixels[(y * cw->frameHeight / cw->height) * cw->frameWidth
                                                       + x * cw->frameWidth / cw->width];
            else if (x < cw->frameWidth && y < cw->frameHeight)
                buffer[y * cw->width + x] = cw->pixels[y * cw->frameWidth + x];
        }
    image = XCreateImage(display, DefaultVisual(display, screen), DefaultDepth(display, screen), ZPixmap, 0,
                         (char *)buffer, cw->width, cw->height, 32, 0);
    pixmap = XCreatePixmap(display, cw->win, cw->width, cw->height, DefaultDepth(display, screen));
    gc = XCreateGC(display, pixmap, 0, NULL);
    XPutImage(display, pixmap, gc, image, 0, 0, 0, 0, cw->width, cw->height);
    XSetWindowBackgroundPixmap(display, cw->win, pixmap);
    XClearWindow(display, cw->win);
    XFreeGC(display, gc);
    XFreePixmap(display, pixmap);
    XDestroyImage(image);
    XSync(display, False);
}

int capGetDriverDescriptionA(short index, char *name, int cbName, char *ver, int cbVer)
{
    char path[4096];

    if (!frame_path(index, path, sizeof path))
        return 0;
    device_name(path, name, cbName);
    snprintf(ver, cbVer, "1.0");
    return 1;
}

int capCreateCaptureWindowA(const char *title, int style, int x, int y, int width, short height, int parent, int id)
{
    struct capwindow *cw = NULL;
    int i;

    for (i = 0; i < MAX_WINDOWS && cw == NULL; i++)
        if (windows[i].win == 0)
            cw = &windows[i];
    if (display == NULL)
        display = XOpenDisplay(NULL);
    if (cw == NULL || display == NULL || parent == 0 || width <= 0 || height <= 0)
        return 0;
    memset(cw, 0, sizeof *cw);
    cw->device = -1;
    cw->width = width;
    cw->height = height;
    cw->win = XCreateSimpleWindow(display, (Window)parent, x, y, width, height, 0, 0,
                                  BlackPixel(display, DefaultScreen(display)));
    if (style & WS_VISIBLE)
        XMapWindow(display, cw->win);
    XSync(display, False);
    return (int)cw->win;
}

int SendMessageA(int hwnd, int msg, int wParam, void *lParam)
{
    struct capwindow *cw = find_window(hwnd);
    char path[4096];
    struct capstatus status;
    FILE *clip;

    if (cw == NULL)
        return 0;
    if (msg == WM_CAP_DRIVER_CONNECT) {
        if (cw->device == wParam)
            return 1;
        if (!frame_path(wParam, path, sizeof path) || !load_frame(cw, path))
            return 0;
        cw->device = wParam;
        device_name(path, cw->name, sizeof cw->name);
        return 1;
    }
    if (msg == WM_CAP_DRIVER_DISCONNECT) {
        disconnect(cw);
        redraw(cw);
        return 1;
    }
    if (cw->device < 0)
        return 0;
    switch (msg) {
    case WM_CAP_SET_SCALE:
        cw->scale = wParam != 0;
        return 1;
    case WM_CAP_SET_PREVIEWRATE: /* a still frame has no rate */
        return 1;
    case WM_CAP_SET_PREVIEW:
        cw->preview = wParam != 0;
        redraw(cw);
        return 1;
    case WM_CAP_GET_STATUS:
        memset(&status, 0, sizeof status);
        status.uiImageWidth = cw->frameWidth;
        status.uiImageHeight = cw->frameHeight;
        status.fLiveWindow = cw->preview;
        status.fScale = cw->scale;
        memcpy(lParam, &status, (size_t)wParam < sizeof status ? (size_t)wParam : sizeof status);
        return 1;
    case WM_CAP_EDIT_COPY:
        /* xclip keeps serving the selection after it returns; its output would hold the caller's pipes. */
        clip = popen("xclip -selection clipboard -t image/bmp -i >/dev/null 2>&1", "w");
        if (clip != NULL) {
            fwrite(cw->file, 1, cw->filesize, clip);
            pclose(clip);
        }
        return 1;
    case WM_CAP_DLG_VIDEOFORMAT:
    case WM_CAP_DLG_VIDEOSOURCE:
        fprintf(stderr, "%s dialog: %s %dx%d %d-bit\n", msg == WM_CAP_DLG_VIDEOFORMAT ? "video format" : "video source",
                cw->name, cw->frameWidth, cw->frameHeight, cw->bitCount);
        return 1;
    }
    return 0;
}

int SetWindowPos(int hwnd, int after, int x, int y, int cx, int cy, int flags)
{
    struct capwindow *cw = find_window(hwnd);

    if (cw == NULL || cx <= 0 || cy <= 0)
        return 0;
    cw->width = cx;
    cw->height = cy;
    XResizeWindow(display, cw->win, cx, cy);
    redraw(cw);
    return 1;
}

int DestroyWindow(int hwnd)
{
    struct capwindow *cw = find_window(hwnd);

    if (cw == NULL)
        return 0;
    disconnect(cw);
    XDestroyWindow(display, cw->win);
    XSync(display, False);
    cw->win = 0;
    return 1;
}
