/* Stand-in for the two Windows user32 calls the dialogs make (SetParent, GetWindowRect), built by
 * gcc as libuser32.dll.so beside the assemblies, where Mono looks for "user32.dll". There are no
 * native windows to re-parent: SetParent does nothing; GetWindowRect gives the rectangle of the
 * host example's main window (handle 1) and fails for any other handle. */
#include <stdint.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

int32_t SetParent(int32_t child, int32_t newParent) { return 0; }

int32_t GetWindowRect(int32_t hwnd, RECT *rect)
{
    if (hwnd != 1 || rect == 0) return 0;
    rect->left = 0; rect->top = 0; rect->right = 1280; rect->bottom = 1024;
    return 1;
}
