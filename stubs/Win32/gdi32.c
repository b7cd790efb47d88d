/*
 * Stand-in for the Windows library gdi32 (Windows renderer), for running under Mono on Linux.
 * It is NOT a renderer: every function does nothing and returns a neutral success value
 * (handles are a dummy non-zero value, paths and metafiles are empty, text has no extent), so
 * that the drawing code of TORTERIO.BeldeTo runs without DllNotFoundException. Text and
 * metafiles drawn through gdi32 therefore do not appear. Built by stubs/Win32/Win32StandIn.targets.
 */
#include <stdint.h>
#include <string.h>

typedef intptr_t H;
#define DUMMY_HANDLE ((H)1)

int BitBlt(H d, int x, int y, int w, int h, H s, int xs, int ys, unsigned rop) { return 1; }
int PtInRegion(H rgn, int x, int y) { return 0; }
int GetRgnBox(H rgn, int32_t *rc) { if (rc) memset(rc, 0, 16); return 1; /* NULLREGION */ }

/* Device context state */
int GetDeviceCaps(H hdc, int index) { return (index == 88 || index == 90) ? 96 : 0; /* LOGPIXELSX/Y */ }
int SetBkMode(H hdc, int mode) { return 1; }
int SetTextColor(H hdc, int color) { return 0; }
unsigned SetTextAlign(H hdc, unsigned mode) { return 0; }
int SetGraphicsMode(H hdc, int mode) { return 1; }
int SetMapMode(H hdc, int mode) { return 1; }
int SetWorldTransform(H hdc, const float *xf) { return 1; }
int ModifyWorldTransform(H hdc, const float *xf, unsigned mode) { return 1; }
int SetWindowExtEx(H hdc, int x, int y, void *size) { return 1; }
int SetViewportExtEx(H hdc, int x, int y, void *size) { return 1; }
int LPtoDP(H hdc, void *pts, int n) { return 1; }
int SelectClipRgn(H hdc, H rgn) { return 1; }

/* GDI objects */
H CreateFontA(int h, int w, int esc, int ori, int weight, unsigned it, unsigned ul, unsigned so,
              int cs, unsigned op, unsigned cp, unsigned q, unsigned pf, const char *face) { return DUMMY_HANDLE; }
H CreateSolidBrush(int color) { return DUMMY_HANDLE; }
H CreatePen(int style, int width, int color) { return DUMMY_HANDLE; }
H SelectObject(H hdc, H obj) { return DUMMY_HANDLE; }
int DeleteObject(H obj) { return 1; }

/* Lines, text, paths */
int MoveToEx(H hdc, int x, int y, void *pt) { return 1; }
int LineTo(H hdc, int x, int y) { return 1; }
int TextOutW(H hdc, int x, int y, const void *str, int len) { return 1; }
int GetTextExtentPoint32W(H hdc, const void *str, int len, int32_t *size) { if (size) { size[0] = 0; size[1] = 0; } return 1; }
int GetTextMetrics(H hdc, void *tm) { return 1; }
int GetTextMetricsW(H hdc, void *tm) { return 1; }
int GetTextMetricsA(H hdc, void *tm) { return 1; }
int BeginPath(H hdc) { return 1; }
int EndPath(H hdc) { return 1; }
int FlattenPath(H hdc) { return 1; }
int GetPath(H hdc, void *pts, void *types, int n) { return 0; /* empty path */ }
int PolyPolygon(H hdc, const void *pts, const int *counts, int n) { return 1; }

/* Enhanced metafiles */
H GetEnhMetaFile(const char *file) { return DUMMY_HANDLE; }
int DeleteEnhMetaFile(H emf) { return 1; }
unsigned GetEnhMetaFileBits(H emf, unsigned size, void *buf) { return 0; }
unsigned GetEnhMetaFileHeader(H emf, unsigned size, void *hdr) { return 0; }
int EnumEnhMetaFile(H hdc, H emf, void *proc, void *data, const void *rect) { return 1; /* no records */ }
int PlayEnhMetaFileRecord(H hdc, void *ht, const void *rec, unsigned n) { return 1; }
int PlayEnhMetaFile(H hdc, H emf, const void *rect) { return 1; }
