/*
 * Stand-in for the Windows DLLs that the Luna code calls through P/Invoke, for Mono on Linux:
 * gdi32.dll, user32.dll (FillRect, DrawText, PostMessage), usp10.dll (ScriptString*),
 * winspool.drv (OpenPrinter, ClosePrinter, DocumentProperties, GetPrinter) and shell32.dll
 * (SHGetFileInfo). Mapped by <dllmap> in App.config. Drawing and measuring go through libgdiplus:
 * under Mono an HDC is libgdiplus' GpGraphics*, and GdipCreateFromHDC draws onto its surface.
 * Under Mono, strings of Auto/Ansi declares arrive as UTF-8 (counts stay UTF-16 units): TextOut,
 * DrawText, CreateDC, ScriptStringAnalyse; Unicode ones as UTF-16: LOGFONT (clsFont, LOGFONTW),
 * DOCINFO, the API class (winspool, shell32). Mono binds the unsuffixed names first.
 * Only MM_TEXT is known (other map modes draw as MM_TEXT); DrawText does no '&' prefixes.
 * A printer DC (CreateDC) is a page bitmap; EndPage saves page 1 to DOCINFO.pOutputFile and page n
 * to "<name>-n<ext>" (TIFF for .tif/.tiff, PNG otherwise; no file name: <tmp>/<device>.png).
 * Printers are CUPS destinations (libcups loaded at run time).
 */
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <math.h>
#include <errno.h>
#include <dlfcn.h>

typedef unsigned short WCHAR;
typedef int BOOL;
typedef int GpStatus;
typedef void GpGraphics, GpFont, GpFontFamily, GpBrush, GpPen, GpPath, GpStringFormat, GpImage, GpRegion, GpMatrix, GpImageAttributes;
typedef struct { float X, Y, Width, Height; } RectF;
typedef struct { int left, top, right, bottom; } RECT;
typedef struct { unsigned int d1; unsigned short d2, d3; unsigned char d4[8]; } CLSID;

/* GDI+ flat API (libgdiplus) */
GpStatus GdipCreateFromHDC(void *, GpGraphics **);
GpStatus GdipGetDC(GpGraphics *, void **);
GpStatus GdipReleaseDC(GpGraphics *, void *);
GpStatus GdipSaveGraphics(GpGraphics *, unsigned int *);
GpStatus GdipRestoreGraphics(GpGraphics *, unsigned int);
GpStatus GdipResetWorldTransform(GpGraphics *);
GpStatus GdipGetPageUnit(GpGraphics *, int *);
GpStatus GdipGetDpiX(GpGraphics *, float *);
GpStatus GdipGetDpiY(GpGraphics *, float *);
GpStatus GdipScaleWorldTransform(GpGraphics *, float, float, int);
GpStatus GdipDeleteGraphics(GpGraphics *);
GpStatus GdipGetImageGraphicsContext(GpImage *, GpGraphics **);
GpStatus GdipCreateBitmapFromScan0(int, int, int, int, unsigned char *, GpImage **);
GpStatus GdipBitmapSetResolution(GpImage *, float, float);
GpStatus GdipDisposeImage(GpImage *);
GpStatus GdipSaveImageToFile(GpImage *, const WCHAR *, const CLSID *, void *);
GpStatus GdipGraphicsClear(GpGraphics *, unsigned int);
GpStatus GdipSetTextRenderingHint(GpGraphics *, int);
GpStatus GdipSetSmoothingMode(GpGraphics *, int);
GpStatus GdipSetWorldTransform(GpGraphics *, GpMatrix *);
GpStatus GdipCreateMatrix2(float, float, float, float, float, float, GpMatrix **);
GpStatus GdipDeleteMatrix(GpMatrix *);
GpStatus GdipCreateFontFamilyFromName(const WCHAR *, void *, GpFontFamily **);
GpStatus GdipGetGenericFontFamilySansSerif(GpFontFamily **);
GpStatus GdipDeleteFontFamily(GpFontFamily *);
GpStatus GdipGetEmHeight(GpFontFamily *, int, unsigned short *);
GpStatus GdipGetCellAscent(GpFontFamily *, int, unsigned short *);
GpStatus GdipGetCellDescent(GpFontFamily *, int, unsigned short *);
GpStatus GdipCreateFont(GpFontFamily *, float, int, int, GpFont **);
GpStatus GdipDeleteFont(GpFont *);
GpStatus GdipStringFormatGetGenericTypographic(GpStringFormat **);
GpStatus GdipCloneStringFormat(GpStringFormat *, GpStringFormat **);
GpStatus GdipSetStringFormatFlags(GpStringFormat *, int);
GpStatus GdipMeasureString(GpGraphics *, const WCHAR *, int, GpFont *, const RectF *, GpStringFormat *, RectF *, int *, int *);
GpStatus GdipDrawString(GpGraphics *, const WCHAR *, int, GpFont *, const RectF *, GpStringFormat *, GpBrush *);
GpStatus GdipCreateSolidFill(unsigned int, GpBrush **);
GpStatus GdipDeleteBrush(GpBrush *);
GpStatus GdipFillRectangleI(GpGraphics *, GpBrush *, int, int, int, int);
GpStatus GdipFillRectangle(GpGraphics *, GpBrush *, float, float, float, float);
GpStatus GdipCreatePen1(unsigned int, float, int, GpPen **);
GpStatus GdipSetPenDashStyle(GpPen *, int);
GpStatus GdipSetPenLineJoin(GpPen *, int);
GpStatus GdipSetPenStartCap(GpPen *, int);
GpStatus GdipSetPenEndCap(GpPen *, int);
GpStatus GdipDeletePen(GpPen *);
GpStatus GdipCreatePath(int, GpPath **);
GpStatus GdipAddPathString(GpPath *, const WCHAR *, int, GpFontFamily *, int, float, const RectF *, GpStringFormat *);
GpStatus GdipAddPathPath(GpPath *, GpPath *, BOOL);
GpStatus GdipGetPointCount(GpPath *, int *);
GpStatus GdipTransformPath(GpPath *, GpMatrix *);
GpStatus GdipDrawPath(GpGraphics *, GpPen *, GpPath *);
GpStatus GdipDeletePath(GpPath *);
GpStatus GdipIsVisibleRegionPoint(GpRegion *, float, float, GpGraphics *, BOOL *);
GpStatus GdipDrawImageRectRectI(GpGraphics *, GpImage *, int, int, int, int, int, int, int, int, int, GpImageAttributes *, void *, void *);

/* ---- strings ---- */
static WCHAR *u8to16(const char *s, int max, int *len)
{
	int n = 0, cap = s ? (int)strlen(s) + 1 : 1;
	WCHAR *w = malloc(sizeof(WCHAR) * (cap + 1));
	const unsigned char *p = (const unsigned char *)s;
	while (p && *p && (max < 0 || n < max)) {
		unsigned int c = *p++;
		int k = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
		c &= k == 3 ? 7 : k == 2 ? 15 : k == 1 ? 31 : 127;
		while (k-- > 0 && (*p & 0xC0) == 0x80) c = (c << 6) | (*p++ & 63);
		if (c >= 0x10000) { c -= 0x10000; w[n++] = 0xD800 | (c >> 10); c = 0xDC00 | (c & 0x3FF); if (max >= 0 && n >= max) break; }
		w[n++] = c;
	}
	w[n] = 0;
	if (len) *len = n;
	return w;
}

/* A VB Declare passes its String ByRef (VBByRefStr): Mono copies back the first n bytes of the UTF-8
 * buffer, n being the string's length, and throws on a cut multi-byte character. The callers pass
 * temporaries, so the copied-back text is made plain ASCII of that length. */
static void vb_copy_back(const char *s, int n)
{
	for (int i = 0; i < n && s[i]; i++)
		if ((unsigned char)s[i] >= 0x80) ((char *)s)[i] = '?';
}

static char *u16to8(const WCHAR *w)
{
	int n = 0, o = 0;
	while (w && w[n]) n++;
	char *s = malloc(n * 3 + 1);
	for (int i = 0; i < n; i++) {
		unsigned int c = w[i];
		if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
		if (c < 0x80) s[o++] = c;
		else if (c < 0x800) { s[o++] = 0xC0 | c >> 6; s[o++] = 0x80 | (c & 63); }
		else if (c < 0x10000) { s[o++] = 0xE0 | c >> 12; s[o++] = 0x80 | (c >> 6 & 63); s[o++] = 0x80 | (c & 63); }
		else { s[o++] = 0xF0 | c >> 18; s[o++] = 0x80 | (c >> 12 & 63); s[o++] = 0x80 | (c >> 6 & 63); s[o++] = 0x80 | (c & 63); }
	}
	s[o] = 0;
	return s;
}

/* ---- GDI objects ---- */
enum { OBJ_FONT = 1, OBJ_PEN, OBJ_BRUSH };
typedef struct {
	int lfHeight, lfWidth, lfEscapement, lfOrientation, lfWeight;
	unsigned char lfItalic, lfUnderline, lfStrikeOut, lfCharSet, lfOutPrecision, lfClipPrecision, lfQuality, lfPitchAndFamily;
	WCHAR lfFaceName[32];
} LOGFONTW;
typedef struct {
	int type;
	LOGFONTW lf;
	GpFontFamily *fam; GpFont *font;
	int style; float em, sx, ascent, height;
	int pstyle, pwidth; unsigned int color;
} Obj;

typedef struct DC {
	void *hdc;
	Obj *font, *pen, *brush;
	unsigned int text_color, bk_color;
	int bk_mode, map_mode;
	GpPath *path; int in_path;
	/* printer DC */
	GpImage *page; WCHAR *out; char *device; int pageno;
	struct DC *next;
} DC;

static DC *dcs;
static Obj stock_font = { OBJ_FONT }, stock_pen = { OBJ_PEN }, stock_brush = { OBJ_BRUSH, .color = 0xFFFFFF };

static DC *dc_get(void *hdc)
{
	DC *d;
	if (!hdc) return NULL;
	for (d = dcs; d; d = d->next) if (d->hdc == hdc) return d;
	d = calloc(1, sizeof(DC));
	d->hdc = hdc; d->font = &stock_font; d->pen = &stock_pen; d->brush = &stock_brush;
	d->bk_color = 0xFFFFFF; d->bk_mode = 2; d->map_mode = 1;
	d->next = dcs; dcs = d;
	return d;
}

static unsigned int argb(unsigned int colorref)
{
	return 0xFF000000u | (colorref & 0xFF) << 16 | (colorref & 0xFF00) | (colorref >> 16 & 0xFF);
}

static GpGraphics *measure_g(void)
{
	static GpGraphics *g;
	if (!g) {
		GpImage *b;
		GdipCreateBitmapFromScan0(1, 1, 0, 0x26200A, NULL, &b);
		GdipGetImageGraphicsContext(b, &g);
		GdipSetTextRenderingHint(g, 4);
	}
	return g;
}

static GpStringFormat *fmt(void)
{
	static GpStringFormat *f;
	if (!f) {
		GpStringFormat *t;
		GdipStringFormatGetGenericTypographic(&t);
		GdipCloneStringFormat(t, &f);
		GdipSetStringFormatFlags(f, 0x800 | 0x1000 | 0x4000); /* MeasureTrailingSpaces|NoWrap|NoClip */
	}
	return f;
}

static float width_of(Obj *f, const WCHAR *s, int n)
{
	RectF lay = { 0, 0, 100000, 100000 }, box = { 0 };
	if (n <= 0) return 0;
	GdipMeasureString(measure_g(), s, n, f->font, &lay, fmt(), &box, NULL, NULL);
	return box.Width * f->sx;
}

/* Builds the GDI+ font of a LOGFONT: negative height = em height, positive = cell height,
   width = average character width (taken as the mean advance of a..z). */
static Obj *font_ready(Obj *f)
{
	unsigned short emh = 1, asc = 1, desc = 0;
	if (f->font) return f;
	WCHAR face[33] = { 0 };
	memcpy(face, f->lf.lfFaceName, sizeof f->lf.lfFaceName);
	if (!face[0] || GdipCreateFontFamilyFromName(face, NULL, &f->fam) != 0 || !f->fam)
		GdipGetGenericFontFamilySansSerif(&f->fam);
	f->style = (f->lf.lfWeight >= 600 ? 1 : 0) | (f->lf.lfItalic ? 2 : 0) | (f->lf.lfUnderline ? 4 : 0) | (f->lf.lfStrikeOut ? 8 : 0);
	GdipGetEmHeight(f->fam, f->style, &emh);
	GdipGetCellAscent(f->fam, f->style, &asc);
	GdipGetCellDescent(f->fam, f->style, &desc);
	f->em = f->lf.lfHeight < 0 ? -f->lf.lfHeight : f->lf.lfHeight > 0 ? (float)f->lf.lfHeight * emh / (asc + desc) : 16;
	f->ascent = f->em * asc / emh;
	f->height = f->em * (asc + desc) / emh;
	GdipCreateFont(f->fam, f->em, f->style & 3, 2 /* UnitPixel */, &f->font);
	if (!f->font) return NULL;
	if (f->style & 12) { GdipDeleteFont(f->font); GdipCreateFont(f->fam, f->em, f->style, 2, &f->font); }
	f->sx = 1;
	if (f->lf.lfWidth > 0) {
		static const WCHAR az[] = { 'a','b','c','d','e','f','g','h','i','j','k','l','m','n','o','p','q','r','s','t','u','v','w','x','y','z' };
		float avg = width_of(f, az, 26) / 26;
		if (avg > 0) f->sx = f->lf.lfWidth / avg;
	}
	return f;
}

static Obj *dc_font(DC *d) { return font_ready(d && d->font ? d->font : &stock_font); }

void *CreateFontIndirect(const LOGFONTW *lf)
{
	Obj *o = calloc(1, sizeof(Obj));
	o->type = OBJ_FONT; o->lf = *lf;
	if (!font_ready(o)) { free(o); return NULL; }
	return o;
}

void *CreatePen(int style, int width, unsigned int color)
{
	Obj *o = calloc(1, sizeof(Obj));
	o->type = OBJ_PEN; o->pstyle = style; o->pwidth = width; o->color = color;
	return o;
}

void *CreateSolidBrush(unsigned int color)
{
	Obj *o = calloc(1, sizeof(Obj));
	o->type = OBJ_BRUSH; o->color = color;
	return o;
}

void *SelectObject(void *hdc, void *h)
{
	DC *d = dc_get(hdc);
	Obj *o = h, **slot;
	if (!d || !o) return NULL;
	slot = o->type == OBJ_FONT ? &d->font : o->type == OBJ_PEN ? &d->pen : o->type == OBJ_BRUSH ? &d->brush : NULL;
	if (!slot) return NULL;
	Obj *old = *slot;
	*slot = o;
	return old;
}

BOOL DeleteObject(void *h)
{
	Obj *o = h;
	if (!o || o == &stock_font || o == &stock_pen || o == &stock_brush) return 0;
	for (DC *d = dcs; d; d = d->next) {
		if (d->font == o) d->font = &stock_font;
		if (d->pen == o) d->pen = &stock_pen;
		if (d->brush == o) d->brush = &stock_brush;
	}
	if (o->font) GdipDeleteFont(o->font);
	if (o->fam) GdipDeleteFontFamily(o->fam);
	free(o);
	return 1;
}

int SetBkMode(void *hdc, int mode) { DC *d = dc_get(hdc); int o; if (!d) return 0; o = d->bk_mode; d->bk_mode = mode; return o; }
int SetMapMode(void *hdc, int mode) { DC *d = dc_get(hdc); int o; if (!d) return 0; o = d->map_mode; d->map_mode = mode; return o; }
unsigned int SetTextColor(void *hdc, unsigned int c) { DC *d = dc_get(hdc); unsigned int o; if (!d) return 0xFFFFFFFF; o = d->text_color; d->text_color = c; return o; }

/* A graphics drawing onto the HDC's surface; the printer DC is its own graphics. */
static unsigned int dc_saved;
static GpGraphics *dc_graphics(void *hdc, Obj *f)
{
	GpGraphics *g = NULL;
	if (GdipCreateFromHDC(hdc, &g) != 0) return NULL;
	/* the printer graphics draws nothing while its HDC is out; an HDC draws untransformed */
	if (g == hdc) { GdipReleaseDC(g, hdc); GdipSaveGraphics(g, &dc_saved); GdipResetWorldTransform(g); }
	GdipSetTextRenderingHint(g, f && f->lf.lfQuality == 3 ? 1 : 4);
	GdipSetSmoothingMode(g, 4);
	return g;
}
static void dc_graphics_end(void *hdc, GpGraphics *g) { if (g && g != hdc) GdipDeleteGraphics(g); else if (g) { GdipRestoreGraphics(g, dc_saved); GdipGetDC(g, &hdc); } }

static int is_joined(WCHAR c);
static float *char_xs(Obj *f, const WCHAR *s, int n);

/* Text space -> device: width scaling, escapement (tenths of a degree, counter-clockwise), origin. */
static GpMatrix *text_matrix(Obj *f, float x, float y)
{
	GpMatrix *m;
	double a = -f->lf.lfEscapement * M_PI / 1800.0;
	GdipCreateMatrix2(f->sx * cos(a), f->sx * sin(a), -sin(a), cos(a), x, y, &m);
	return m;
}

static BOOL text_out(DC *d, int x, int y, const WCHAR *w, int n)
{
	Obj *f = dc_font(d);
	if (!f) return 0;
	GpMatrix *m = text_matrix(f, x, y);
	RectF at = { 0, 0, 0, 0 };
	if (d->in_path) {
		GpPath *p;
		GdipCreatePath(0, &p);
		GdipAddPathString(p, w, n, f->fam, f->style, f->em, &at, fmt());
		GdipTransformPath(p, m);
		if (GdipGetPointCount(p, &n) == 0 && n > 0) GdipAddPathPath(d->path, p, 0);   /* libgdiplus faults on an empty path (blanks) */
		GdipDeletePath(p);
	} else {
		GpGraphics *g = dc_graphics(d->hdc, f);
		GpBrush *b;
		if (!g) { GdipDeleteMatrix(m); return 0; }
		GdipSetWorldTransform(g, m);
		if (d->bk_mode == 2) {
			GdipCreateSolidFill(argb(d->bk_color), &b);
			GdipFillRectangle(g, b, 0, 0, width_of(f, w, n) / f->sx, f->height);
			GdipDeleteBrush(b);
		}
		GdipCreateSolidFill(argb(d->text_color), &b);
		if (f->sx == 1) GdipDrawString(g, w, n, f->font, &at, fmt(), b);
		else {   /* libgdiplus stretches the glyphs but not their advances: place each cluster */
			float *xs = char_xs(f, w, n);
			double a = -f->lf.lfEscapement * M_PI / 1800.0;
			for (int i = 0, j; i < n; i = j) {
				for (j = i + 1; j < n && is_joined(w[j]); j++) ;
				GpMatrix *mi = text_matrix(f, x + xs[i] * cos(a), y + xs[i] * sin(a));
				GdipSetWorldTransform(g, mi);
				GdipDrawString(g, w + i, j - i, f->font, &at, fmt(), b);
				GdipDeleteMatrix(mi);
			}
			free(xs);
		}
		GdipDeleteBrush(b);
		dc_graphics_end(d->hdc, g);
	}
	GdipDeleteMatrix(m);
	return 1;
}

BOOL TextOut(void *hdc, int x, int y, const char *s, int n)
{
	DC *d = dc_get(hdc);
	int len;
	if (!d || !s) return 0;
	WCHAR *w = u8to16(s, n, &len);
	vb_copy_back(s, n);
	BOOL r = text_out(d, x, y, w, len);
	free(w);
	return r;
}

BOOL BeginPath(void *hdc)
{
	DC *d = dc_get(hdc);
	if (!d) return 0;
	if (d->path) GdipDeletePath(d->path);
	GdipCreatePath(0, &d->path);
	d->in_path = 1;
	return 1;
}

BOOL EndPath(void *hdc) { DC *d = dc_get(hdc); if (!d || !d->in_path) return 0; d->in_path = 0; return 1; }

BOOL StrokePath(void *hdc)
{
	DC *d = dc_get(hdc);
	GpPen *pen;
	if (!d || !d->path || d->in_path) return 0;
	if (d->pen->pstyle != 5) {  /* PS_NULL draws nothing */
		GpGraphics *g = dc_graphics(hdc, NULL);
		if (!g) return 0;
		GdipCreatePen1(argb(d->pen->color), d->pen->pwidth > 0 ? d->pen->pwidth : 1, 2, &pen);
		if (d->pen->pstyle >= 1 && d->pen->pstyle <= 4) GdipSetPenDashStyle(pen, d->pen->pstyle);
		GdipSetPenLineJoin(pen, 2);           /* CreatePen: round joins and caps */
		GdipSetPenStartCap(pen, 2);
		GdipSetPenEndCap(pen, 2);
		GdipDrawPath(g, pen, d->path);
		GdipDeletePen(pen);
		dc_graphics_end(hdc, g);
	}
	GdipDeletePath(d->path);
	d->path = NULL;
	return 1;
}

int FillRect(void *hdc, const RECT *r, void *hbr)
{
	Obj *o = hbr;
	GpBrush *b;
	if (!hdc || !r || !o || o->type != OBJ_BRUSH) return 0;
	GpGraphics *g = dc_graphics(hdc, NULL);
	if (!g) return 0;
	GdipCreateSolidFill(argb(o->color), &b);
	GdipFillRectangleI(g, b, r->left, r->top, r->right - r->left, r->bottom - r->top);
	GdipDeleteBrush(b);
	dc_graphics_end(hdc, g);
	return 1;
}

BOOL PtInRegion(void *hrgn, int x, int y)
{
	BOOL in = 0;  /* under Mono an HRGN from Region.GetHrgn is libgdiplus' GpRegion* */
	if (!hrgn || GdipIsVisibleRegionPoint(hrgn, x, y, NULL, &in) != 0) return 0;
	return in;
}

/* ---- character classes shared by DrawText and ScriptString ---- */
static int is_space(WCHAR c) { return c == ' ' || c == '\t' || c == 0x3000 || (c >= 0x2000 && c <= 0x200B); }
static int is_wide(WCHAR c)
{
	return (c >= 0x1100 && c <= 0x115F) || (c >= 0x2E80 && c <= 0xA4CF) || (c >= 0xAC00 && c <= 0xD7A3) ||
	       (c >= 0xD800 && c <= 0xDBFF) || (c >= 0xF900 && c <= 0xFAFF) || (c >= 0xFE30 && c <= 0xFE4F) ||
	       (c >= 0xFF00 && c <= 0xFFEF);
}
static int is_joined(WCHAR c)   /* continues the previous cluster */
{
	return (c >= 0xDC00 && c <= 0xDFFF) || (c >= 0x0300 && c <= 0x036F) || c == 0x3099 || c == 0x309A ||
	       (c >= 0xFE00 && c <= 0xFE0F) || c == 0x200D;
}
static int can_break(const WCHAR *s, int i)   /* a line may break before s[i] */
{
	if (i <= 0 || is_joined(s[i])) return 0;
	if (is_space(s[i - 1]) && !is_space(s[i])) return 1;
	return (is_wide(s[i]) || is_wide(s[i - 1])) && !is_space(s[i]);
}

/* x positions of every character (x[n] = total width); clusters measured as a whole. */
static float *char_xs(Obj *f, const WCHAR *s, int n)
{
	float *x = calloc(n + 1, sizeof(float));
	for (int i = 0; i < n;) {
		int j = i + 1;
		while (j < n && is_joined(s[j])) x[j++] = x[i];
		x[j] = x[i] + width_of(f, s + i, j - i);
		i = j;
	}
	return x;
}

/* ---- DrawText ---- */
#define DT_CENTER 1
#define DT_RIGHT 2
#define DT_VCENTER 4
#define DT_BOTTOM 8
#define DT_WORDBREAK 0x10
#define DT_SINGLELINE 0x20
#define DT_CALCRECT 0x400

int DrawText(void *hdc, const char *s, int n, RECT *r, unsigned int flags)
{
	DC *d = dc_get(hdc);
	Obj *f = dc_font(d);
	int len, nl = 0, maxw = 0;
	if (!d || !f || !s || !r) return 0;
	WCHAR *w = u8to16(s, n, &len);
	float *x = char_xs(f, w, len);
	int *ls = malloc(sizeof(int) * (len + 2) * 2);   /* line start/end pairs */
	int limit = r->right - r->left;
	int wrap = (flags & DT_WORDBREAK) && !(flags & DT_SINGLELINE);
	for (int i = 0;;) {
		int st = i, e = i, brk = -1, te;
		while (e < len && ((flags & DT_SINGLELINE) || (w[e] != '\r' && w[e] != '\n'))) {
			if (wrap && e > st && can_break(w, e)) brk = e;
			if (wrap && brk > st && !is_space(w[e]) && x[e + 1] - x[st] > limit) { e = brk; break; }
			e++;
		}
		int hard = e < len && (w[e] == '\r' || w[e] == '\n');
		for (te = e; !hard && te > st && is_space(w[te - 1]); te--) ;   /* spaces at a wrap hang */
		ls[nl * 2] = st; ls[nl * 2 + 1] = te; nl++;
		if (x[te] - x[st] > maxw) maxw = (int)ceilf(x[te] - x[st]);
		if (e >= len) break;
		if (hard) i = e + (w[e] == '\r' && e + 1 < len && w[e + 1] == '\n' ? 2 : 1);
		else for (i = e; i < len && is_space(w[i]); i++) ;
		if (i >= len) break;
	}
	int lh = (int)ceilf(f->height), th = lh * nl;
	if (flags & DT_CALCRECT) {
		r->right = r->left + maxw;
		r->bottom = r->top + th;
	} else {
		int y = r->top;
		if ((flags & DT_SINGLELINE) && (flags & DT_VCENTER)) y = r->top + (r->bottom - r->top - lh) / 2;
		else if ((flags & DT_SINGLELINE) && (flags & DT_BOTTOM)) y = r->bottom - lh;
		for (int k = 0; k < nl; k++, y += lh) {
			int st = ls[k * 2], te = ls[k * 2 + 1];
			float lw = x[te] - x[st];
			int xx = r->left;
			if (flags & DT_CENTER) xx = r->left + (int)((limit - lw) / 2);
			else if (flags & DT_RIGHT) xx = r->right - (int)ceilf(lw);
			if (te > st) text_out(d, xx, y, w + st, te - st);
		}
	}
	free(ls); free(x); free(w);
	return th;
}

/* ---- usp10 ScriptString ---- */
typedef struct { int cx, cy; } SIZE;
typedef struct { int n; SIZE size; unsigned char *attr; float *x; } SSA;

int ScriptStringAnalyse(void *hdc, const char *s, int n, int glyphs, int charset, unsigned int flags, int reqw,
                        void *ctl, void *state, void *dx, void *tabdef, void *inclass, SSA **pssa)
{
	DC *d = dc_get(hdc);
	Obj *f = dc_font(d);
	int len;
	if (!pssa || !s || n <= 0 || !f) return 0x80070057;   /* E_INVALIDARG */
	SSA *a = calloc(1, sizeof(SSA));
	WCHAR *w = u8to16(s, n, &len);
	vb_copy_back(s, n);
	a->n = len;
	a->x = char_xs(f, w, len);
	a->attr = calloc(len + 1, 1);
	for (int i = 0; i < len; i++) {
		int b = can_break(w, i);
		a->attr[i] = (b ? 1 : 0) | (is_space(w[i]) ? 2 : 0) | (is_joined(w[i]) ? 0 : 4) | (b || i == 0 ? 8 : 0);
	}
	a->size.cx = (int)ceilf(a->x[len]);
	a->size.cy = (int)ceilf(f->height);
	free(w);
	*pssa = a;
	return 0;
}

SIZE *ScriptString_pSize(SSA *a) { return a ? &a->size : NULL; }
int *ScriptString_pcOutChars(SSA *a) { return a ? &a->n : NULL; }
unsigned char *ScriptString_pLogAttr(SSA *a) { return a ? a->attr : NULL; }

int ScriptStringCPtoX(SSA *a, int cp, BOOL trailing, int *px)
{
	if (!a || !px || cp < 0 || cp >= a->n) return 0x80070057;
	int e = cp + 1;
	while (e < a->n && !(a->attr[e] & 4)) e++;
	*px = (int)lroundf(trailing ? a->x[e] : a->x[cp]);
	return 0;
}

int ScriptStringFree(SSA **pssa)
{
	if (!pssa || !*pssa) return 0x80070057;
	free((*pssa)->attr); free((*pssa)->x); free(*pssa);
	*pssa = NULL;
	return 0;
}

/* ---- StretchDIBits: 24/32-bit BI_RGB DIBs; SRCAND keeps the page under white pixels ---- */
GpStatus GdipSetInterpolationMode(GpGraphics *, int);
GpStatus GdipSetPixelOffsetMode(GpGraphics *, int);

int StretchDIBits(void *hdc, int xd, int yd, int wd, int hd, int xs, int ys, int ws, int hs,
                  const unsigned char *bits, const unsigned char *bmi, unsigned int usage, unsigned int rop)
{
	int w, h, bpp, comp;
	GpImage *img = NULL;
	if (!hdc || !bits || !bmi) return 0;
	memcpy(&w, bmi + 4, 4); memcpy(&h, bmi + 8, 4); bpp = bmi[14] | bmi[15] << 8; memcpy(&comp, bmi + 16, 4);
	if (comp != 0 || (bpp != 24 && bpp != 32) || w <= 0 || h == 0) return 0;
	int stride = (w * bpp + 31) / 32 * 4, ah = abs(h), top = h < 0 ? ys : ah - ys - hs;
	unsigned char *px = malloc((size_t)w * ah * 4);
	for (int y = 0; y < ah; y++) {   /* top-down BGRA; the DIB's alpha byte plays no part */
		const unsigned char *s = bits + (size_t)(h < 0 ? y : ah - 1 - y) * stride;
		unsigned char *d = px + (size_t)y * w * 4;
		for (int x = 0; x < w; x++, s += bpp / 8, d += 4) {
			d[0] = s[0]; d[1] = s[1]; d[2] = s[2];
			d[3] = rop == 0x8800C6 && (s[0] & s[1] & s[2]) == 255 ? 0 : 255;
		}
	}
	GdipCreateBitmapFromScan0(w, ah, w * 4, 0x26200A, px, &img);
	GpGraphics *g = img ? dc_graphics(hdc, NULL) : NULL;
	GpStatus st = 1;
	if (g) {
		GdipSetInterpolationMode(g, 5);
		GdipSetPixelOffsetMode(g, 4);
		int u = 0;   /* libgdiplus places images on a printer page in points, not in 1/100 inch or pixels */
		float dx = 0, dy = 0;
		if (g == hdc && GdipGetPageUnit(g, &u) == 0 && u == 1) GdipScaleWorldTransform(g, .72f, .72f, 0);
		else if (u == 2 && GdipGetDpiX(g, &dx) == 0 && GdipGetDpiY(g, &dy) == 0) GdipScaleWorldTransform(g, 72 / dx, 72 / dy, 0);
		st = GdipDrawImageRectRectI(g, img, xd, yd, wd, hd, xs, top, ws, hs, 2, NULL, NULL, NULL);
		dc_graphics_end(hdc, g);
	}
	if (img) GdipDisposeImage(img);
	free(px);
	return st == 0 ? hs : 0;
}

/* ---- CUPS (System.Drawing's printers under Mono) ---- */
typedef struct { char *name, *value; } cups_option_t;
typedef struct { char *name, *instance; int is_default, num_options; cups_option_t *options; } cups_dest_t;
static void *cups(const char *fn)
{
	static void *h;
	if (!h) h = dlopen("libcups.so.2", RTLD_LAZY);
	return h ? dlsym(h, fn) : NULL;
}
static cups_dest_t *dest_get(const char *name)
{
	cups_dest_t *(*get)(void *, const char *, const char *) = cups("cupsGetNamedDest");
	return get && name && *name ? get(NULL, name, NULL) : NULL;
}
static void dest_free(cups_dest_t *d) { void (*fr)(int, cups_dest_t *) = cups("cupsFreeDests"); if (d && fr) fr(1, d); }
static const char *dest_opt(cups_dest_t *d, const char *key)
{
	for (int i = 0; d && i < d->num_options; i++) if (!strcmp(d->options[i].name, key)) return d->options[i].value;
	return NULL;
}

/* The queue's Resolution: the user's lpoptions, else its PPD's default (as Mono reads it). */
static int ppd_dpi(cups_dest_t *dest, const char *name)
{
	const char *(*get)(const char *) = cups("cupsGetPPD"), *res = dest_opt(dest, "Resolution");
	void *(*open)(const char *) = cups("ppdOpenFile"), (*close)(void *) = cups("ppdClose");
	const char *(*find)(void *, const char *) = cups("ppdFindOption");
	if (res || !get || !open || !close || !find) return res ? atoi(res) : 0;
	const char *file = get(name);
	void *ppd = file ? open(file) : NULL;
	const char *opt = ppd ? find(ppd, "Resolution") : NULL;
	int dpi = opt ? atoi(opt + 42) : 0;   /* ppd_option_t: conflicted, keyword[41], defchoice[41] */
	if (ppd) close(ppd);
	if (file) remove(file);   /* cupsGetPPD's copy (or link) in the temporary folder */
	return dpi;
}

/* DEVMODEW as GDI.DEVMODE lays it out (220 bytes) + a private area holding the full printer name. */
#define DM_SIZE 220
#define DM_EXTRA 64
static short dm16(const unsigned char *dm, int off) { short v; memcpy(&v, dm + off, 2); return v; }
static void dm16set(unsigned char *dm, int off, int v) { short s = v; memcpy(dm + off, &s, 2); }

static void devmode_make(cups_dest_t *dest, const char *name, unsigned char *dm)
{
	float pw = 210, ph = 297;   /* mm; used when the printer names no media */
	int dpi = 300, fields = 1 | 2 | 4 | 8 | 0x100 | 0x400 | 0x2000;
	const char *media = dest_opt(dest, "media"), *res = dest_opt(dest, "printer-resolution");
	char unit[3] = "";
	memset(dm, 0, DM_SIZE + DM_EXTRA);
	for (int i = 0; i < 31 && name[i]; i++) dm16set(dm, i * 2, (unsigned char)name[i]);
	if (media && strrchr(media, '_') && sscanf(strrchr(media, '_') + 1, "%fx%f%2s", &pw, &ph, unit) == 3 && !strcmp(unit, "in")) {
		pw *= 25.4f; ph *= 25.4f;
	}
	if (res) dpi = atoi(res) > 0 ? atoi(res) : dpi;
	else { int q = ppd_dpi(dest, name); dpi = q > 0 ? q : dpi; }
	dm16set(dm, 64, 0x401); dm16set(dm, 68, DM_SIZE); dm16set(dm, 70, DM_EXTRA);
	memcpy(dm + 72, &fields, 4);
	dm16set(dm, 76, 1); dm16set(dm, 80, (int)lroundf(ph * 10)); dm16set(dm, 82, (int)lroundf(pw * 10));
	dm16set(dm, 84, 100); dm16set(dm, 86, 1); dm16set(dm, 90, dpi); dm16set(dm, 96, dpi);
	strncpy((char *)dm + DM_SIZE, name, DM_EXTRA - 1);
}

/* ---- printer device context ---- */
void *CreateDC(const char *driver, const char *device, const char *output, const unsigned char *dm)
{
	unsigned char def[DM_SIZE + DM_EXTRA];
	GpImage *img = NULL;
	GpGraphics *g = NULL;
	if (!dm || dm16(dm, 68) < 100) {
		cups_dest_t *d = dest_get(device);
		devmode_make(d, device ? device : "", def);
		dest_free(d);
		dm = def;
	}
	int dpi = dm16(dm, 96) > 0 ? dm16(dm, 96) : dm16(dm, 90) > 0 ? dm16(dm, 90) : 300;
	int w = (int)lround(dm16(dm, 82) / 254.0 * dpi), h = (int)lround(dm16(dm, 80) / 254.0 * dpi);
	if (dm16(dm, 76) == 2) { int t = w; w = h; h = t; }
	if (w <= 0 || h <= 0 || GdipCreateBitmapFromScan0(w, h, 0, 0x26200A, NULL, &img) != 0) return NULL;
	GdipBitmapSetResolution(img, dpi, dpi);
	GdipGetImageGraphicsContext(img, &g);
	GdipGraphicsClear(g, 0xFFFFFFFF);
	DC *d = dc_get(g);
	d->page = img;
	d->device = strdup(device ? device : "printer");
	return g;
}

void *ResetDC(void *hdc, const void *dm) { DC *d = dc_get(hdc); return d && d->page ? hdc : NULL; }

typedef struct { int cbSize; const WCHAR *pDocName, *pOutputFile, *pDatatype; } DOCINFOW;

int StartDoc(void *hdc, const DOCINFOW *di)
{
	DC *d = dc_get(hdc);
	if (!d || !d->page || !di) return 0;
	free(d->out);
	if (di->pOutputFile && di->pOutputFile[0]) {
		int n = 0;
		while (di->pOutputFile[n]) n++;
		d->out = malloc((n + 1) * sizeof(WCHAR));
		memcpy(d->out, di->pOutputFile, (n + 1) * sizeof(WCHAR));
	} else {
		char path[4096];
		const char *tmp = getenv("TMPDIR");
		snprintf(path, sizeof path, "%s/%s.png", tmp && *tmp ? tmp : "/tmp", d->device);
		d->out = u8to16(path, -1, NULL);
	}
	d->pageno = 0;
	return 1;
}

int StartPage(void *hdc)
{
	DC *d = dc_get(hdc);
	if (!d || !d->page || !d->out) return 0;
	return GdipGraphicsClear(hdc, 0xFFFFFFFF) == 0;
}

int EndPage(void *hdc)
{
	DC *d = dc_get(hdc);
	if (!d || !d->page || !d->out) return 0;
	char *name = u16to8(d->out), path[4096], *dot = strrchr(name, '.'), *sl = strrchr(name, '/');
	if (dot && sl && dot < sl) dot = NULL;
	int tiff = dot && (!strcasecmp(dot, ".tif") || !strcasecmp(dot, ".tiff"));
	if (++d->pageno == 1) snprintf(path, sizeof path, "%s", name);
	else if (dot) snprintf(path, sizeof path, "%.*s-%d%s", (int)(dot - name), name, d->pageno, dot);
	else snprintf(path, sizeof path, "%s-%d", name, d->pageno);
	CLSID enc = { 0x557CF400 | (tiff ? 5 : 6), 0x1A04, 0x11D3, { 0x9A, 0x73, 0x00, 0x00, 0xF8, 0x1E, 0xF3, 0x2E } };
	WCHAR *wp = u8to16(path, -1, NULL);
	GpStatus st = GdipSaveImageToFile(d->page, wp, &enc, NULL);
	free(wp); free(name);
	return st == 0 ? 1 : -1;
}

int EndDoc(void *hdc) { DC *d = dc_get(hdc); if (!d || !d->out) return -1; free(d->out); d->out = NULL; return 1; }
int AbortDoc(void *hdc) { return EndDoc(hdc); }

BOOL DeleteDC(void *hdc)
{
	DC **p = &dcs;
	while (*p && (*p)->hdc != hdc) p = &(*p)->next;
	if (!hdc || !*p) return 0;
	DC *d = *p;
	*p = d->next;
	if (d->path) GdipDeletePath(d->path);
	if (d->page) { GdipDeleteGraphics(hdc); GdipDisposeImage(d->page); }
	free(d->out); free(d->device); free(d);
	return 1;
}

/* ---- winspool.drv (API class: Unicode) ---- */
typedef struct { cups_dest_t *dest; char *name; } PRN;

static BOOL open_printer(char *name, PRN **ph)
{
	cups_dest_t *d = dest_get(name);
	if (!ph) { free(name); return 0; }
	*ph = NULL;
	if (!d) { free(name); errno = 1801; return 0; }   /* ERROR_INVALID_PRINTER_NAME */
	*ph = calloc(1, sizeof(PRN));
	(*ph)->dest = d; (*ph)->name = name;
	return 1;
}
BOOL OpenPrinter(const WCHAR *name, PRN **ph, void *def) { return open_printer(name ? u16to8(name) : NULL, ph); }

BOOL ClosePrinter(PRN *h)
{
	if (!h) return 0;
	dest_free(h->dest); free(h->name); free(h);
	return 1;
}

static int doc_props(PRN *h, unsigned char *out, const unsigned char *in, int mode)
{
	static const int merge[][2] = { {1,76},{2,78},{4,80},{8,82},{0x10,84},{0x100,86},{0x200,88},{0x400,90},
	                                {0x800,92},{0x1000,94},{0x2000,96},{0x4000,98},{0x8000,100} };
	if (!h) return -1;
	if (mode == 0 || !out) return DM_SIZE + DM_EXTRA;
	devmode_make(h->dest, h->name, out);
	if ((mode & 8) && in && dm16(in, 68) == DM_SIZE) {   /* DM_IN_BUFFER: the caller's set fields win */
		int fin, fout;
		memcpy(&fin, in + 72, 4); memcpy(&fout, out + 72, 4);
		for (unsigned i = 0; i < sizeof merge / sizeof merge[0]; i++)
			if (fin & merge[i][0]) { memcpy(out + merge[i][1], in + merge[i][1], 2); fout |= merge[i][0]; }
		memcpy(out + 72, &fout, 4);
	}
	return 1;   /* IDOK; DM_IN_PROMPT shows no dialog here */
}
int DocumentProperties(void *hwnd, PRN *h, const WCHAR *dev, unsigned char *out, const unsigned char *in, int mode) { return doc_props(h, out, in, mode); }

/* PRINTER_INFO_2: 13 pointers, 8 DWORDs; then the DEVMODE and the strings. */
BOOL GetPrinter(PRN *h, int level, unsigned char *buf, int cb, int *needed)
{
	const char *s[13] = { 0 };
	int need = 13 * sizeof(void *) + 32 + DM_SIZE + DM_EXTRA;
	if (!h || level != 2) { errno = 124; return 0; }   /* ERROR_INVALID_LEVEL */
	s[1] = h->name; s[3] = dest_opt(h->dest, "device-uri"); s[4] = dest_opt(h->dest, "printer-make-and-model");
	s[5] = dest_opt(h->dest, "printer-info"); s[6] = dest_opt(h->dest, "printer-location"); s[10] = "RAW";
	for (int i = 0; i < 13; i++) if (s[i]) need += (strlen(s[i]) + 1) * 2;
	if (needed) *needed = need;
	if (!buf || cb < need) { errno = 122; return 0; }   /* ERROR_INSUFFICIENT_BUFFER */
	memset(buf, 0, need);
	void **ptr = (void **)buf;
	unsigned int *dw = (unsigned int *)(buf + 13 * sizeof(void *));
	unsigned char *p = buf + 13 * sizeof(void *) + 32;
	devmode_make(h->dest, h->name, p);
	ptr[7] = p; p += DM_SIZE + DM_EXTRA;
	for (int i = 0; i < 13; i++) {
		if (!s[i]) continue;
		ptr[i] = p;
		int n;
		WCHAR *w = u8to16(s[i], -1, &n);
		memcpy(p, w, (n + 1) * 2); p += (n + 1) * 2; free(w);
	}
	dw[0] = h->dest->is_default ? 4 : 0;   /* Attributes: PRINTER_ATTRIBUTE_DEFAULT */
	return 1;
}

/* Raw jobs (clsPrinterCmmDevice): to DOC_INFO_1.pOutputFile when named, else a CUPS raw job. */
typedef struct { const WCHAR *pDocName, *pOutputFile, *pDatatype; } DOC_INFO_1W;
static FILE *raw_file;
static int raw_job;
int StartDocPrinter(PRN *h, int level, const DOC_INFO_1W *di)
{
	if (!h || level != 1 || !di || raw_file || raw_job) return 0;
	if (di->pOutputFile && di->pOutputFile[0]) {
		char *fn = u16to8(di->pOutputFile);
		raw_file = fopen(fn, "wb");
		free(fn);
		return raw_file ? 1 : 0;
	}
	int (*create)(void *, const char *, const char *, int, void *) = cups("cupsCreateJob");
	int (*start)(void *, const char *, int, const char *, const char *, int) = cups("cupsStartDocument");
	char *title = u16to8(di->pDocName);
	raw_job = create ? create(NULL, h->name, title, 0, NULL) : 0;
	if (raw_job && start(NULL, h->name, raw_job, title, "application/vnd.cups-raw", 1) != 100) raw_job = 0;
	free(title);
	return raw_job;
}
BOOL WritePrinter(PRN *h, const void *buf, int cb, int *written)
{
	int (*wr)(void *, const void *, size_t) = cups("cupsWriteRequestData");
	int ok = raw_file ? fwrite(buf, 1, cb, raw_file) == (size_t)cb : raw_job && wr && wr(NULL, buf, cb) == 100;
	if (written) *written = ok ? cb : 0;
	return ok;
}
BOOL EndDocPrinter(PRN *h)
{
	int (*fin)(void *, const char *) = cups("cupsFinishDocument");
	int ok = raw_file ? fclose(raw_file) == 0 : raw_job && fin && h && fin(NULL, h->name) == 0;
	raw_file = NULL; raw_job = 0;
	return ok;
}

/* ---- user32 PostMessage: Mono's windows have no native message queue to post to ---- */
BOOL PostMessage(void *hwnd, unsigned int msg, void *wp, void *lp) { errno = 1400; return 0; }   /* ERROR_INVALID_WINDOW_HANDLE */

/* ---- shell32 SHGetFileInfo, SHGFI_TYPENAME: the type name Windows gives an unregistered extension ---- */
typedef struct { void *hIcon; int iIcon; unsigned int dwAttributes; WCHAR szDisplayName[260], szTypeName[80]; } SHFILEINFOW;
void *SHGetFileInfo(const WCHAR *wpath, unsigned int attr, SHFILEINFOW *sfi, unsigned int cb, unsigned int flags)
{
	char name[200] = "", *path = wpath ? u16to8(wpath) : NULL;
	const char *dot = path ? strrchr(path, '.') : NULL, *sl = path ? strrchr(path, '/') : NULL;
	if (!sfi || !(flags & 0x400)) { free(path); return 0; }   /* SHGFI_TYPENAME */
	memset(sfi, 0, sizeof *sfi);
	if (dot && (!sl || dot > sl) && dot[1]) {
		int n = 0;
		for (const char *c = dot + 1; *c && n < 60; c++) name[n++] = (*c >= 'a' && *c <= 'z') ? *c - 32 : *c;
		name[n++] = ' ';
	}
	strcat(name, "ファイル");
	int n;
	WCHAR *w = u8to16(name, 79, &n);
	memcpy(sfi->szTypeName, w, n * sizeof(WCHAR));
	free(w); free(path);
	return (void *)1;
}
