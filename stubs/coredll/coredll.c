/* Stand-in for coredll.dll, the Windows CE system DLL that 002_ApiMethod calls, built as libcoredll.so
 * (Mono looks for that name beside the program). A plain stand-in of the shell and GDI, with only the
 * functions ApiMethod calls: one top-level window of class "HHTaskBar" whose visibility ShowWindow sets,
 * a screen of a fixed size, bitmaps made as libgdiplus bitmaps (what an HBITMAP is under Mono), and DCs
 * that keep their selected object and colours. BitBlt moves no pixels. Each call is written to stderr. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define TASKBAR ((intptr_t)0x100)
#define DESKTOP ((intptr_t)0x10)
#define STOCK_BITMAP ((intptr_t)0x20)
#define SCREEN_WIDTH 800
#define SCREEN_HEIGHT 480
#define PIXEL_FORMAT_32BPP_ARGB 0x26200A
#define MAX_DCS 64
#define MAX_BITMAPS 64

int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
int GdipDisposeImage(void *image);

struct dc {
    intptr_t handle;
    intptr_t selected;
    int bk_color;
    int text_color;
};

static int taskbar_visible = 1;
static struct dc dcs[MAX_DCS];
static intptr_t bitmaps[MAX_BITMAPS];
static intptr_t next_dc = 0x1000;

/* The DC with this handle; an HDC that came from elsewhere (Graphics.GetHdc) is taken in on first use. */
static struct dc *find_dc(intptr_t handle, int take_in)
{
    struct dc *free_slot = NULL;
    for (int i = 0; i < MAX_DCS; i++) {
        if (dcs[i].handle == handle && handle != 0)
            return &dcs[i];
        if (dcs[i].handle == 0 && free_slot == NULL)
            free_slot = &dcs[i];
    }
    if (!take_in || free_slot == NULL)
        return NULL;
    free_slot->handle = handle;
    free_slot->selected = STOCK_BITMAP;
    free_slot->bk_color = 0xFFFFFF;
    free_slot->text_color = 0;
    return free_slot;
}

static intptr_t new_dc(void)
{
    return find_dc(next_dc, 1) ? next_dc++ : 0;
}

static int free_dc(intptr_t handle)
{
    struct dc *dc = find_dc(handle, 0);
    if (dc)
        dc->handle = 0;
    return dc != NULL;
}

/* Sets the background (text 0) or text colour of a DC and gives back the one it had. */
static int set_color(const char *name, intptr_t hdc, int color, int text)
{
    struct dc *dc = find_dc(hdc, 1);
    int previous = 0;
    if (dc) {
        int *field = text ? &dc->text_color : &dc->bk_color;
        previous = *field;
        *field = color;
    }
    fprintf(stderr, "coredll: %s(%#lx, 0x%06x) = 0x%06x\n", name, (long)hdc, color, previous);
    return previous;
}

static intptr_t new_bitmap(int width, int height)
{
    void *bitmap = NULL;
    if (width <= 0 || height <= 0 || GdipCreateBitmapFromScan0(width, height, 0, PIXEL_FORMAT_32BPP_ARGB, NULL, &bitmap) != 0)
        return 0;
    for (int i = 0; i < MAX_BITMAPS; i++)
        if (bitmaps[i] == 0) {
            bitmaps[i] = (intptr_t)bitmap;
            return (intptr_t)bitmap;
        }
    GdipDisposeImage(bitmap);
    return 0;
}

int FindWindow(const char *class_name, const char *window_name)
{
    int found = class_name != NULL && strcmp(class_name, "HHTaskBar") == 0 ? (int)TASKBAR : 0;
    fprintf(stderr, "coredll: FindWindow(\"%s\", \"%s\") = %#x\n", class_name ? class_name : "", window_name ? window_name : "", found);
    return found;
}

int ShowWindow(int hwnd, int cmd_show)
{
    int was_visible = 0;
    if (hwnd == TASKBAR) {
        was_visible = taskbar_visible;
        taskbar_visible = cmd_show != 0;
    }
    fprintf(stderr, "coredll: ShowWindow(%#x, %d) = %d\n", hwnd, cmd_show, was_visible);
    return was_visible;
}

intptr_t GetDesktopWindow(void)
{
    fprintf(stderr, "coredll: GetDesktopWindow() = %#lx\n", (long)DESKTOP);
    return DESKTOP;
}

intptr_t GetDC(intptr_t hwnd)
{
    intptr_t handle = new_dc();
    fprintf(stderr, "coredll: GetDC(%#lx) = %#lx\n", (long)hwnd, (long)handle);
    return handle;
}

intptr_t ReleaseDC(intptr_t hwnd, intptr_t hdc)
{
    int released = free_dc(hdc);
    fprintf(stderr, "coredll: ReleaseDC(%#lx, %#lx) = %d\n", (long)hwnd, (long)hdc, released);
    return released;
}

int GetSystemMetrics(int index)
{
    int value = index == 0 ? SCREEN_WIDTH : index == 1 ? SCREEN_HEIGHT : 0;
    fprintf(stderr, "coredll: GetSystemMetrics(%d) = %d\n", index, value);
    return value;
}

intptr_t CreateCompatibleDC(intptr_t hdc)
{
    intptr_t handle = new_dc();
    fprintf(stderr, "coredll: CreateCompatibleDC(%#lx) = %#lx\n", (long)hdc, (long)handle);
    return handle;
}

intptr_t DeleteDC(intptr_t hdc)
{
    int deleted = free_dc(hdc);
    fprintf(stderr, "coredll: DeleteDC(%#lx) = %d\n", (long)hdc, deleted);
    return deleted;
}

intptr_t CreateCompatibleBitmap(intptr_t hdc, int width, int height)
{
    intptr_t bitmap = new_bitmap(width, height);
    fprintf(stderr, "coredll: CreateCompatibleBitmap(%#lx, %d, %d) = %#lx\n", (long)hdc, width, height, (long)bitmap);
    return bitmap;
}

intptr_t CreateBitmap(int width, int height, int planes, int bits_per_pixel, void *bits)
{
    intptr_t bitmap = new_bitmap(width, height);
    fprintf(stderr, "coredll: CreateBitmap(%d, %d, %d, %d, %p) = %#lx\n", width, height, planes, bits_per_pixel, bits, (long)bitmap);
    return bitmap;
}

intptr_t SelectObject(intptr_t hdc, intptr_t object)
{
    struct dc *dc = find_dc(hdc, 1);
    intptr_t previous = 0;
    if (dc) {
        previous = dc->selected;
        dc->selected = object;
    }
    fprintf(stderr, "coredll: SelectObject(%#lx, %#lx) = %#lx\n", (long)hdc, (long)object, (long)previous);
    return previous;
}

intptr_t DeleteObject(intptr_t object)
{
    int deleted = 0;
    for (int i = 0; i < MAX_BITMAPS && object != 0; i++)
        if (bitmaps[i] == object) {
            GdipDisposeImage((void *)object);
            bitmaps[i] = 0;
            deleted = 1;
        }
    fprintf(stderr, "coredll: DeleteObject(%#lx) = %d\n", (long)object, deleted);
    return deleted;
}

int SetBkColor(intptr_t hdc, int color)
{
    return set_color("SetBkColor", hdc, color, 0);
}

int SetTextColor(intptr_t hdc, int color)
{
    return set_color("SetTextColor", hdc, color, 1);
}

int BitBlt(intptr_t dest, int x_dest, int y_dest, int width, int height, intptr_t source, int x_src, int y_src, int rop)
{
    fprintf(stderr, "coredll: BitBlt(%#lx, %d, %d, %d, %d, %#lx, %d, %d, %#x) = 1\n", (long)dest, x_dest, y_dest,
            width, height, (long)source, x_src, y_src, rop);
    return 1;
}
