/* Stand-in for the Windows clipboard calls of user32.dll that the chart form and its chart control use
   (there is no Windows DLL here; Mono finds these in libuser32.so beside the assembly). An in-process
   clipboard: one handle for each standard format, kept until the clipboard is emptied. */
#include <stddef.h>

#define FORMATS 32

static void *handles[FORMATS];
static int opened;

int OpenClipboard(void *window) { return opened = 1; }

int CloseClipboard(void) {
    int was = opened;
    opened = 0;
    return was;
}

int EmptyClipboard(void) {
    for (int format = 0; format < FORMATS; format++) handles[format] = NULL;
    return opened;
}

void *SetClipboardData(unsigned format, void *handle) {
    if (!opened || format >= FORMATS) return NULL;
    return handles[format] = handle;
}

void *GetClipboardData(unsigned format) {
    return opened && format < FORMATS ? handles[format] : NULL;
}

int IsClipboardFormatAvailable(unsigned format) {
    return format < FORMATS && handles[format] != NULL;
}
