/*
 * Stand-in for the Windows user32.dll and gdi32.dll calls that BraveRen makes (NativeMethods.vb).
 * Windows is the host program here and this machine has none, so these entry points only answer
 * the way Windows does when there is no taskbar and no native edit control behind a handle:
 * FindWindow finds nothing, messages are left unhandled (0), and the caret and GDI calls succeed
 * without drawing. src/App.config maps both DLL names to this library under Mono.
 */
#include <stdint.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

void *FindWindow(const void *class_name, const void *window_name) { return 0; }
int ShowWindow(void *hwnd, int cmd_show) { return 0; }
intptr_t SendMessage(void *hwnd, int msg, int wparam, RECT *lparam) { return 0; }
int SendMessageW(void *hwnd, int msg, int wparam, int lparam) { return 0; }
int CreateCaret(void *hwnd, void *bitmap, int width, int height) { return 1; }
int ShowCaret(void *hwnd) { return 1; }
int DestroyCaret(void) { return 1; }
int DeleteObject(void *object) { return 1; }
