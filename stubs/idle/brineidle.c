/* Stand-in for user32.dll GetLastInputInfo and kernel32.dll GetTickCount, which cannot be had
 * here. BrineRia.exe.config maps the two DllImports of IdleDetector to this library with Mono's
 * dllmap. The last input is the one the X server on $DISPLAY saw (MIT-SCREEN-SAVER extension). */
#include <stdint.h>
#include <time.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

typedef struct {
    uint32_t cbSize;
    uint32_t dwTime;
} LASTINPUTINFO;

/* Milliseconds since an arbitrary start, wrapping at 32 bits as on Windows. */
uint32_t GetTickCount(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)((uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u);
}

/* The connection stays open: Xvfb resets, and forgets the last input, when its last client
 * closes. */
static Display *display;

/* Sets dwTime to the tick of the last input; returns 0 when the X server cannot tell. */
int GetLastInputInfo(LASTINPUTINFO *plii)
{
    int event_base, error_base, ok = 0;
    XScreenSaverInfo *info;
    if (display == NULL && (display = XOpenDisplay(NULL)) == NULL)
        return 0;
    if (!XScreenSaverQueryExtension(display, &event_base, &error_base))
        return 0;
    info = XScreenSaverAllocInfo();
    if (info != NULL && XScreenSaverQueryInfo(display, DefaultRootWindow(display), info)) {
        plii->dwTime = GetTickCount() - (uint32_t)info->idle;
        ok = 1;
    }
    XFree(info);
    return ok;
}
