/*
 * Stand-in for the parts of Windows' user32.dll and gdi32.dll that Ralvaria.Forms calls, built as
 * libuser32.so beside RalvariaForms.dll; RalvariaForms.dll.config sends gdi32.dll here too.
 *
 * Text measuring (cMeasureString): under Mono an HDC is a libgdiplus Graphics pointer and
 * Font.ToHfont returns the libgdiplus font pointer. GetDC hands out the graphics of a small
 * in-memory bitmap, SelectObject records a font for it, and DrawText with DT_CALCRECT measures
 * with libgdiplus' GdipMeasureString. Nothing is drawn.
 *
 * The focused window (ApplicationIsActivated): GetForegroundWindow is the X window with the
 * input focus, and GetWindowThreadProcessId asks the X server's X-Resource extension which
 * process owns it. Mono's window handles are X window ids.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/extensions/XRes.h>

typedef struct {
    float x, y, width, height;
} RectF;

typedef struct {
    int32_t left, top, right, bottom;
} RECT;

/* libgdiplus' flat API, as much of it as is used here. */
extern int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
extern int GdipGetImageGraphicsContext(void *image, void **graphics);
extern int GdipDeleteGraphics(void *graphics);
extern int GdipDisposeImage(void *image);
extern int GdipGetGenericFontFamilySansSerif(void **family);
extern int GdipCreateFont(void *family, float size, int style, int unit, void **font);
extern int GdipMeasureString(void *graphics, const uint16_t *text, int length, void *font,
                             const RectF *layout, void *format, RectF *box, int *fitted, int *lines);

#define PixelFormat32bppARGB 0x26200A
#define UnitPoint 3
#define DT_CALCRECT 0x400
#define DT_WORDBREAK 0x10
#define MAX_DCS 64

typedef struct {
    void *graphics, *bitmap, *font;
} DC;

static DC dcs[MAX_DCS];
static int dc_count;

static DC *find_dc(void *hdc)
{
    int i;
    for (i = 0; i < dc_count; i++)
        if (dcs[i].graphics == hdc)
            return &dcs[i];
    return NULL;
}

void *GetDC(void *hwnd)
{
    DC dc = {NULL, NULL, NULL};
    (void)hwnd;
    if (dc_count == MAX_DCS || GdipCreateBitmapFromScan0(16, 16, 0, PixelFormat32bppARGB, NULL, &dc.bitmap) != 0)
        return NULL;
    if (GdipGetImageGraphicsContext(dc.bitmap, &dc.graphics) != 0) {
        GdipDisposeImage(dc.bitmap);
        return NULL;
    }
    dcs[dc_count++] = dc;
    return dc.graphics;
}

int ReleaseDC(void *hwnd, void *hdc)
{
    DC *dc = find_dc(hdc);
    (void)hwnd;
    if (!dc)
        return 0;
    GdipDeleteGraphics(dc->graphics);
    GdipDisposeImage(dc->bitmap);
    *dc = dcs[--dc_count];
    return 1;
}

/* Records the font for the DC and returns the one selected before. */
void *SelectObject(void *hdc, void *object)
{
    DC *dc = find_dc(hdc);
    void *before;
    if (!dc)
        return NULL;
    before = dc->font;
    dc->font = object;
    return before;
}

/* The fonts belong to Mono, which frees them itself. */
int DeleteObject(void *object)
{
    return object != NULL;
}

/*
 * The font for a DC. Graphics.FromHdc on one of our DCs makes a Graphics of its own, whose GetHdc
 * is not one of ours; it takes the font of the newest DC still held, as Windows would give the
 * same DC back.
 */
static void *font_for(void *hdc)
{
    static void *fallback;
    DC *dc = find_dc(hdc);
    if (!dc && dc_count)
        dc = &dcs[dc_count - 1];
    if (dc && dc->font)
        return dc->font;
    if (!fallback) {
        void *family = NULL;
        GdipGetGenericFontFamilySansSerif(&family);
        GdipCreateFont(family, 8.25f, 0, UnitPoint, &fallback);
    }
    return fallback;
}

/* UTF-8, as Mono passes an Ansi string, to UTF-16; returns the count of code units. */
static int to_utf16(const unsigned char *s, uint16_t *out)
{
    int n = 0;
    while (*s) {
        uint32_t c = *s++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more)
            c &= 0x3F >> more;
        while (more-- && (*s & 0xC0) == 0x80)
            c = (c << 6) | (*s++ & 0x3F);
        if (c >= 0x10000) {
            c -= 0x10000;
            out[n++] = 0xD800 | (c >> 10);
            c = 0xDC00 | (c & 0x3FF);
        }
        out[n++] = c;
    }
    out[n] = 0;
    return n;
}

/* With DT_CALCRECT, sets the rectangle to the size of the text, wrapped at its width with
   DT_WORDBREAK; returns the text's height. Draws nothing. */
int DrawText(void *hdc, const char *text, int count, RECT *rect, unsigned int format)
{
    RectF layout = {0, 0, 0, 0}, box = {0, 0, 0, 0};
    uint16_t *wide;
    int length, fitted = 0, lines = 0;
    (void)count;
    if (!text || !rect || !(format & DT_CALCRECT))
        return 0;
    wide = malloc((strlen(text) + 1) * sizeof(uint16_t));
    length = to_utf16((const unsigned char *)text, wide);
    if (format & DT_WORDBREAK)
        layout.width = (float)(rect->right - rect->left);
    if (GdipMeasureString(hdc, wide, length, font_for(hdc), &layout, NULL, &box, &fitted, &lines) != 0) {
        free(wide);
        return 0;
    }
    free(wide);
    rect->right = rect->left + (int32_t)(box.width + 0.999f);
    rect->bottom = rect->top + (int32_t)(box.height + 0.999f);
    return rect->bottom - rect->top;
}

static Display *display(void)
{
    static Display *dpy;
    if (!dpy)
        dpy = XOpenDisplay(NULL);
    return dpy;
}

/* The X window with the input focus, or 0 when none has it. */
void *GetForegroundWindow(void)
{
    Display *dpy = display();
    Window focus = None;
    int revert;
    if (!dpy)
        return NULL;
    XGetInputFocus(dpy, &focus, &revert);
    if (focus == None || focus == PointerRoot)
        return NULL;
    return (void *)(uintptr_t)focus;
}

/* Sets *process to the id of the process whose X client owns the window; returns it, or 0. */
unsigned int GetWindowThreadProcessId(void *hwnd, unsigned int *process)
{
    Display *dpy = display();
    XResClientIdSpec spec;
    XResClientIdValue *ids = NULL;
    long n = 0, i;
    unsigned int pid = 0;
    if (dpy && hwnd) {
        spec.client = (XID)(uintptr_t)hwnd;
        spec.mask = XRES_CLIENT_ID_PID_MASK;
        if (XResQueryClientIds(dpy, 1, &spec, &n, &ids) == Success) {
            for (i = 0; i < n; i++)
                if (XResGetClientIdType(&ids[i]) == XRES_CLIENT_ID_PID)
                    pid = (unsigned int)XResGetClientPid(&ids[i]);
            XResClientIdsDestroy(n, ids);
        }
    }
    if (process)
        *process = pid;
    return pid;
}
