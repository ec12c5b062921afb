/* Stand-in for the parts of Windows' gdi32 and msimg32 that BitBlitter calls (CreateCompatibleDC,
 * SelectObject, DeleteDC, DeleteObject, BitBlt, TransparentBlt, GetPixel), doing their work on
 * Mono's libgdiplus. bitblt.dll.config maps the DLL names to it; on Windows the real DLLs serve.
 * Under Mono an HDC is a libgdiplus Graphics and an HBITMAP a libgdiplus Bitmap. A memory DC is a
 * Graphics on a 1x1 stock bitmap; selecting a bitmap swaps its contents with a Graphics made on
 * that bitmap, so the handle that callers hold draws on the selected bitmap. */
#include <dlfcn.h>
#include <malloc.h>
#include <stdint.h>
#include <string.h>

typedef int BOOL;
typedef void *HDC;
int GdipCreateBitmapFromScan0(int, int, int, int, void *, void **);
int GdipGetImageGraphicsContext(void *, void **);
int GdipCreateFromHDC(HDC, void **);
int GdipDeleteGraphics(void *);
int GdipDisposeImage(void *);
int GdipBitmapGetPixel(void *, int, int, uint32_t *);
int GdipBitmapSetPixel(void *, int, int, uint32_t);
int GdipDrawImageRectI(void *, void *, int, int, int, int);

#define FORMAT_32BPP_ARGB 0x26200A
#define SRCCOPY 0xCC0020
#define SLOTS 64

/* One memory DC: the handle given out, its stock bitmap, the bitmap selected now, and the Graphics
 * that holds the handle's swapped-out contents while another bitmap than the stock one is selected. */
typedef struct { HDC dc; void *stock, *selected, *swapped; } MemDC;
static MemDC dcs[SLOTS];
/* Handles given whole, to widen the ones that callers narrow to 32 bits. */
static HDC known[SLOTS];
static int known_next;

static void remember(HDC h)
{
	for (int i = 0; i < SLOTS; i++)
		if (known[i] == h)
			return;
	known[known_next] = h;
	known_next = (known_next + 1) % SLOTS;
}

static HDC widen(int narrow)
{
	HDC any = NULL;
	if (narrow == 0)
		return NULL;
	for (int i = 0; i < SLOTS; i++) {
		if (known[i] && (uint32_t)(uintptr_t)known[i] == (uint32_t)narrow)
			return known[i];
		if (known[i])
			any = known[i];
	}
	return (HDC)(((uintptr_t)any & ~(uintptr_t)0xFFFFFFFF) | (uint32_t)narrow);
}

/* Turns a COLORREF (0x00BBGGRR) into the colour bits of an ARGB (0x..RRGGBB), and back. */
static uint32_t swap_red_blue(uint32_t c)
{
	return (c >> 16 & 0xFF) | (c & 0xFF00) | (c & 0xFF) << 16;
}

static MemDC *find(HDC dc)
{
	for (int i = 0; i < SLOTS; i++)
		if (dc && dcs[i].dc == dc)
			return &dcs[i];
	return NULL;
}

static void swap(void *a, void *b)
{
	size_t n = malloc_usable_size(a) < malloc_usable_size(b) ? malloc_usable_size(a) : malloc_usable_size(b);
	char tmp[n];
	memcpy(tmp, a, n);
	memcpy(a, b, n);
	memcpy(b, tmp, n);
}

/* Selects the stock bitmap back, so the handle draws on it again. */
static void unswap(MemDC *m)
{
	if (m->swapped) {
		swap(m->dc, m->swapped);
		GdipDeleteGraphics(m->swapped);
		m->swapped = NULL;
	}
	m->selected = m->stock;
}

HDC CreateCompatibleDC(HDC hdc)
{
	MemDC *m = NULL;
	for (int i = 0; i < SLOTS && !m; i++)
		if (!dcs[i].dc)
			m = &dcs[i];
	if (!m || GdipCreateBitmapFromScan0(1, 1, 0, FORMAT_32BPP_ARGB, NULL, &m->stock) != 0)
		return NULL;
	if (GdipGetImageGraphicsContext(m->stock, &m->dc) != 0) {
		GdipDisposeImage(m->stock);
		m->dc = NULL;
		return NULL;
	}
	if (hdc)
		remember(hdc);
	remember(m->dc);
	m->selected = m->stock;
	m->swapped = NULL;
	return m->dc;
}

void *SelectObject(HDC dc, void *bitmap)
{
	MemDC *m = find(dc);
	void *previous, *g;
	if (!m || !bitmap)
		return NULL;
	previous = m->selected;
	if (bitmap == previous)
		return previous;
	if (bitmap != m->stock && GdipGetImageGraphicsContext(bitmap, &g) != 0)
		return NULL;
	unswap(m);
	if (bitmap != m->stock) {
		swap(m->dc, g);
		m->swapped = g;
		m->selected = bitmap;
	}
	return previous;
}

BOOL DeleteDC(HDC dc)
{
	MemDC *m = find(dc);
	if (!m)
		return 0;
	unswap(m);
	GdipDeleteGraphics(m->dc);
	GdipDisposeImage(m->stock);
	m->dc = NULL;
	return 1;
}

BOOL DeleteObject(void *bitmap)
{
	return bitmap && GdipDisposeImage(bitmap) == 0;
}

/* libgdiplus' own BitBlt (SRCCOPY only), which copies between the surfaces of any two Graphics. */
static BOOL gdiplus_bitblt(HDC dest, int x, int y, int w, int h, HDC src, int xs, int ys, int rop)
{
	static BOOL (*blt)(HDC, int, int, int, int, HDC, int, int, int);
	if (!blt)
		blt = dlsym(dlopen("libgdiplus.so.0", RTLD_LAZY), "BitBlt");
	return blt && dest && src && blt(dest, x, y, w, h, src, xs, ys, rop);
}

BOOL BitBlt(int dest, int x, int y, int w, int h, int src, int xs, int ys, int rop)
{
	return gdiplus_bitblt(widen(dest), x, y, w, h, widen(src), xs, ys, rop);
}

/* Draws the source rectangle stretched into the destination rectangle, leaving out the pixels of
 * crTransparent (a COLORREF, 0x00BBGGRR). libgdiplus filters every scaled draw, so the stretch is
 * done here, nearest-neighbour, and the result drawn unscaled. */
BOOL TransparentBlt(int dest, int xd, int yd, int wd, int hd, int src, int xs, int ys, int ws, int hs, uint32_t crTransparent)
{
	void *part = NULL, *pg = NULL, *out = NULL, *target = NULL;
	HDC dest_dc = widen(dest);
	uint32_t key = swap_red_blue(crTransparent), argb;
	BOOL ok = ws > 0 && hs > 0 && wd > 0 && hd > 0
		&& GdipCreateBitmapFromScan0(ws, hs, 0, FORMAT_32BPP_ARGB, NULL, &part) == 0
		&& GdipGetImageGraphicsContext(part, &pg) == 0
		&& gdiplus_bitblt(pg, 0, 0, ws, hs, widen(src), xs, ys, SRCCOPY)
		&& GdipCreateBitmapFromScan0(wd, hd, 0, FORMAT_32BPP_ARGB, NULL, &out) == 0;
	for (int y = 0; ok && y < hd; y++)
		for (int x = 0; x < wd; x++)
			if (GdipBitmapGetPixel(part, x * ws / wd, y * hs / hd, &argb) == 0 && (argb & 0xFFFFFF) != key)
				GdipBitmapSetPixel(out, x, y, argb);
	ok = ok && dest_dc && GdipCreateFromHDC(dest_dc, &target) == 0
		&& GdipDrawImageRectI(target, out, xd, yd, wd, hd) == 0;
	if (target)
		GdipDeleteGraphics(target);
	if (out)
		GdipDisposeImage(out);
	if (pg)
		GdipDeleteGraphics(pg);
	if (part)
		GdipDisposeImage(part);
	return ok;
}

/* The COLORREF of a pixel of the bitmap selected into a memory DC; CLR_INVALID where none is read. */
int GetPixel(int hdc, int x, int y)
{
	MemDC *m = find(widen(hdc));
	uint32_t argb;
	if (!m || GdipBitmapGetPixel(m->selected, x, y, &argb) != 0)
		return -1;
	return swap_red_blue(argb);
}
