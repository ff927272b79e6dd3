/*
 * Stand-in for the five functions of Windows' user32.dll that clsInactiveProcessMonitor calls.
 * These machines have no Windows desktop: every answer comes from the X display named by DISPLAY.
 * Built with gcc as libuser32.so; Mono finds it under the name user32.dll through the dllmap in
 * clsCloseInactiveProcs.dll.config.
 */
#include <X11/Xlib.h>
#include <X11/extensions/XRes.h>
#include <X11/extensions/scrnsaver.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <time.h>
#include <unistd.h>

#define EVENT_SYSTEM_FOREGROUND 3u

typedef void (*WinEventProc)(void *hook, uint32_t event, void *hwnd, int32_t idObject,
                             int32_t idChild, uint32_t eventThread, uint32_t eventTime);

typedef struct Hook {
    WinEventProc proc;
    pthread_t thread;
    volatile int stopping;
    struct Hook *next;
} Hook;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *shared_display;
static Hook *hooks;

/* A window that is gone while it is asked about must not end the process. */
static int ignore_x_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

static Display *open_display(void)
{
    XSetErrorHandler(ignore_x_error);
    return XOpenDisplay(NULL);
}

static uint32_t now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)((uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u);
}

/* The child of the root window that holds w, or w where w is already one. */
static Window top_level(Display *d, Window w)
{
    Window root, parent, *children;
    unsigned int n;
    for (;;) {
        if (!XQueryTree(d, w, &root, &parent, &children, &n))
            return 0;
        if (children)
            XFree(children);
        if (parent == root || parent == 0)
            return w;
        w = parent;
    }
}

/* The top-level window with the input focus; where focus follows the pointer, the one under it. */
static Window foreground(Display *d)
{
    Window focus, root_ret, child;
    int revert, rx, ry, wx, wy;
    unsigned int mask;
    XGetInputFocus(d, &focus, &revert);
    if (focus == PointerRoot) {
        if (!XQueryPointer(d, DefaultRootWindow(d), &root_ret, &child, &rx, &ry, &wx, &wy, &mask))
            return 0;
        return child;
    }
    if (focus == None || focus == DefaultRootWindow(d))
        return 0;
    return top_level(d, focus);
}

static Display *shared(void)
{
    if (!shared_display)
        shared_display = open_display();
    return shared_display;
}

void *GetForegroundWindow(void)
{
    Window w = 0;
    pthread_mutex_lock(&lock);
    if (shared())
        w = foreground(shared_display);
    pthread_mutex_unlock(&lock);
    return (void *)(uintptr_t)w;
}

uint32_t GetWindowThreadProcessId(void *hwnd, uint32_t *processId)
{
    XResClientIdSpec spec;
    XResClientIdValue *ids = NULL;
    long count = 0, i;
    pid_t pid = -1;
    pthread_mutex_lock(&lock);
    if (hwnd && shared()) {
        spec.client = (XID)(uintptr_t)hwnd;
        spec.mask = XRES_CLIENT_ID_PID_MASK;
        if (XResQueryClientIds(shared_display, 1, &spec, &count, &ids) == Success) {
            for (i = 0; i < count && pid < 0; i++)
                pid = XResGetClientPid(&ids[i]);
            XResClientIdsDestroy(count, ids);
        }
    }
    pthread_mutex_unlock(&lock);
    if (pid <= 0) {
        if (processId)
            *processId = 0;
        return 0;
    }
    if (processId)
        *processId = (uint32_t)pid;
    /* The process's main thread, whose id on Linux is the process id. */
    return (uint32_t)pid;
}

typedef struct { uint32_t cbSize; uint32_t dwTime; } LASTINPUTINFO;

int GetLastInputInfo(LASTINPUTINFO *plii)
{
    XScreenSaverInfo *info;
    int ok = 0;
    if (!plii || plii->cbSize != sizeof(LASTINPUTINFO))
        return 0;
    pthread_mutex_lock(&lock);
    if (shared() && (info = XScreenSaverAllocInfo()) != NULL) {
        if (XScreenSaverQueryInfo(shared_display, DefaultRootWindow(shared_display), info)) {
            plii->dwTime = now_ms() - (uint32_t)info->idle;
            ok = 1;
        }
        XFree(info);
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

/* Watches the focused top-level window on a connection of its own and reports each change. */
static void *watch(void *arg)
{
    Hook *h = arg;
    Display *d = open_display();
    Window last = 0, w;
    if (!d)
        return NULL;
    last = foreground(d);
    while (!h->stopping) {
        usleep(50000);
        w = foreground(d);
        if (w != last && !h->stopping) {
            last = w;
            if (w)
                h->proc(h, EVENT_SYSTEM_FOREGROUND, (void *)(uintptr_t)w, 0, 0, 0, now_ms());
        }
    }
    XCloseDisplay(d);
    return NULL;
}

void *SetWinEventHook(uint32_t eventMin, uint32_t eventMax, void *hmod, WinEventProc proc,
                      uint32_t idProcess, uint32_t idThread, uint32_t flags)
{
    Hook *h;
    (void)hmod; (void)idProcess; (void)idThread; (void)flags;
    if (!proc || eventMin > EVENT_SYSTEM_FOREGROUND || eventMax < EVENT_SYSTEM_FOREGROUND)
        return NULL;
    h = calloc(1, sizeof *h);
    if (!h)
        return NULL;
    h->proc = proc;
    if (pthread_create(&h->thread, NULL, watch, h) != 0) {
        free(h);
        return NULL;
    }
    pthread_mutex_lock(&lock);
    h->next = hooks;
    hooks = h;
    pthread_mutex_unlock(&lock);
    return h;
}

/* A handle that is not a live hook, such as one already unhooked, is refused. */
int UnhookWinEvent(void *hook)
{
    Hook **p, *h = NULL;
    pthread_mutex_lock(&lock);
    for (p = &hooks; *p; p = &(*p)->next)
        if (*p == hook) {
            h = *p;
            *p = h->next;
            break;
        }
    pthread_mutex_unlock(&lock);
    if (!h)
        return 0;
    h->stopping = 1;
    /* Unhooked from its own callback, the watcher ends by itself and keeps its record. */
    if (pthread_equal(h->thread, pthread_self())) {
        pthread_detach(h->thread);
        return 1;
    }
    pthread_join(h->thread, NULL);
    free(h);
    return 1;
}
