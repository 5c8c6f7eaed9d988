/*
 * STAND-IN, not part of the product: the Windows entry points that PointerLimiter's NativeMethods
 * declares (user32, gdi32, kernel32, hid.dll), for running the core under Mono on Linux/X11.
 * Behind them sits a simulated presenter: a Logitech receiver (VID_046D&PID_C53E) with a mouse
 * collection and the HID++ vendor collections 0xFF00/1 (short) and 0xFF00/2 (long), next to one
 * ordinary mouse of another vendor. Input reaches the registered windows as WM_INPUT and WM_TIMER,
 * posted to Mono's X11 driver as _SWF_PostMessageAtom client messages. stubs/spotlight drives the
 * presenter through a FIFO ($POINTERLIMITER_SPOTLIGHT). What it prints goes to stderr and, when
 * $POINTERLIMITER_STUB_LOG is set, to that file.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/Xatom.h>
#include <X11/extensions/Xinerama.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef uint16_t WCHAR;
typedef intptr_t (*HOOKPROC)(int code, uintptr_t wParam, intptr_t lParam);
typedef struct { int32_t x, y; } POINT;

#define WM_INPUT 0x00FF
#define WM_TIMER 0x0113
#define ERROR_INVALID_HANDLE 6
#define ERROR_INSUFFICIENT_BUFFER 122
#define IDX_REPROG 9            /* feature 0x1B04, on purpose not the hook's default 7 */
#define IDX_HAPTIC 10           /* feature 0x1A00 */
#define POINTER_CID 216

/* ---------------------------------------------------------------- output */

static void say(const char *fmt, ...)
{
    char line[512];
    va_list ap;
    va_start(ap, fmt);
    vsnprintf(line, sizeof line, fmt, ap);
    va_end(ap);
    fprintf(stderr, "[win32stub] %s\n", line);
    const char *path = getenv("POINTERLIMITER_STUB_LOG");
    FILE *f = path ? fopen(path, "a") : NULL;
    if (f) { fprintf(f, "%s\n", line); fclose(f); }
}

static void narrow(const WCHAR *w, char *out, size_t n)
{
    size_t i = 0;
    for (; w && w[i] && i + 1 < n; i++) out[i] = w[i] < 128 ? (char)w[i] : '?';
    out[i] = 0;
}

static void widen(WCHAR *out, const char *s, size_t n)
{
    size_t i = 0;
    for (; s[i] && i + 1 < n; i++) out[i] = (unsigned char)s[i];
    out[i] = 0;
}

/* ---------------------------------------------------------------- X connection */

static pthread_mutex_t xlock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static Atom post_atom;
static int (*previous_handler)(Display *, XErrorEvent *);

/* Errors on our own connection (e.g. a window Mono has destroyed) are ignored. */
static int on_xerror(Display *d, XErrorEvent *e)
{
    if (d == dpy) return 0;
    return previous_handler ? previous_handler(d, e) : 0;
}

static Display *x(void)
{
    if (!dpy && (dpy = XOpenDisplay(NULL)) != NULL) {
        post_atom = XInternAtom(dpy, "_SWF_PostMessageAtom", False);
        previous_handler = XSetErrorHandler(on_xerror);
    }
    return dpy;
}

static void post_message(unsigned long hwnd, long msg, long wParam, long lParam)
{
    pthread_mutex_lock(&xlock);
    if (x()) {
        XEvent ev;
        memset(&ev, 0, sizeof ev);
        ev.xclient.type = ClientMessage;
        ev.xclient.window = hwnd;
        ev.xclient.message_type = post_atom;
        ev.xclient.format = 32;
        ev.xclient.data.l[0] = (long)hwnd;
        ev.xclient.data.l[1] = msg;
        ev.xclient.data.l[2] = wParam;
        ev.xclient.data.l[3] = lParam;
        XSendEvent(dpy, hwnd, False, 0, &ev);
        XFlush(dpy);
    }
    pthread_mutex_unlock(&xlock);
}

/* ---------------------------------------------------------------- the devices */

struct device { intptr_t handle; uint32_t type; const char *path; uint32_t vid, pid; uint16_t page, usage, outlen; };

static const struct device devices[] = {
    { 0x1001, 0, "\\\\?\\HID#VID_046D&PID_C53E&MI_00#7&2a1b9d2&0&0000#{378de44c-56ef-11d1-bc8c-00a0c91405dd}", 0x046D, 0xC53E, 0x0001, 2, 0 },
    { 0x1002, 2, "\\\\?\\HID#VID_046D&PID_C53E&MI_02&Col01#7&31b0c6d5&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x046D, 0xC53E, 0xFF00, 1, 7 },
    { 0x1003, 2, "\\\\?\\HID#VID_046D&PID_C53E&MI_02&Col02#7&31b0c6d5&0&0001#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x046D, 0xC53E, 0xFF00, 2, 20 },
    { 0x1004, 0, "\\\\?\\HID#VID_1A2C&PID_0E24#6&1f3e41c&0&0000#{378de44c-56ef-11d1-bc8c-00a0c91405dd}", 0x1A2C, 0x0E24, 0x0001, 2, 0 },
};
#define NDEV 4
enum { PRESENTER_MOUSE, SHORT_COLLECTION, LONG_COLLECTION, OTHER_MOUSE };
#define FILE_HANDLE(i) ((intptr_t)0x2000 + (i))

static const struct device *device_of(intptr_t handle)
{
    for (int i = 0; i < NDEV; i++)
        if (devices[i].handle == handle || FILE_HANDLE(i) == handle) return &devices[i];
    return NULL;
}

/* Raw Input registrations: usage page and usage -> target window. */
static struct { uint16_t page, usage; unsigned long hwnd; } registrations[16];

static unsigned long target_of(const struct device *d)
{
    for (int i = 0; i < 16; i++)
        if (registrations[i].hwnd && registrations[i].page == d->page && registrations[i].usage == d->usage)
            return registrations[i].hwnd;
    return 0;
}

/* Input packets in Windows' RAWINPUT layout, handed out by GetRawInputData. */
#define SLOTS 64
#define LPARAM_BASE 0x10000
static struct { long seq; uint32_t size; int consumed; uint8_t data[64]; } packets[SLOTS];
static long next_seq;
static pthread_mutex_t packet_lock = PTHREAD_MUTEX_INITIALIZER;

static long post_input(const struct device *d, const uint8_t *payload, uint32_t length)
{
    unsigned long hwnd = target_of(d);
    if (!hwnd) { say("input from %04X/%u dropped: no window registered", d->page, d->usage); return -1; }
    pthread_mutex_lock(&packet_lock);
    long seq = next_seq++;
    int slot = (int)(seq % SLOTS);
    uint32_t header = 8 + 2 * sizeof(void *);
    packets[slot].seq = seq;
    packets[slot].consumed = 0;
    packets[slot].size = header + length;
    memset(packets[slot].data, 0, sizeof packets[slot].data);
    memcpy(packets[slot].data, &d->type, 4);
    memcpy(packets[slot].data + 4, &packets[slot].size, 4);
    memcpy(packets[slot].data + 8, &d->handle, sizeof(void *));
    memcpy(packets[slot].data + header, payload, length);
    pthread_mutex_unlock(&packet_lock);
    post_message(hwnd, WM_INPUT, 0, LPARAM_BASE + seq);
    return seq;
}

/* RAWMOUSE: usButtonFlags at 4, lLastX at 12, lLastY at 16. */
static long post_mouse(const struct device *d, int32_t dx, int32_t dy, uint16_t buttons)
{
    uint8_t m[24] = { 0 };
    memcpy(m + 4, &buttons, 2);
    memcpy(m + 12, &dx, 4);
    memcpy(m + 16, &dy, 4);
    return post_input(d, m, sizeof m);
}

/* RAWHID: dwSizeHid, dwCount, then one long HID++ report. */
static void post_report(const uint8_t report[20])
{
    uint8_t h[28] = { 20, 0, 0, 0, 1, 0, 0, 0 };
    memcpy(h + 8, report, 20);
    post_input(&devices[LONG_COLLECTION], h, sizeof h);
}

/* ---------------------------------------------------------------- the presenter */

static volatile int diverted, asleep;
static HOOKPROC hook;

static void notify(uint8_t function, int a, int b)
{
    uint8_t r[20] = { 0x11, 0x01, IDX_REPROG, function, (uint8_t)(a >> 8), (uint8_t)a, (uint8_t)(b >> 8), (uint8_t)b };
    post_report(r);
}

/* A HID++ request written to a vendor collection; the device answers on the long one. */
static void hidpp_request(const uint8_t *q, uint32_t n)
{
    if (n < 7 || q[1] == 0xFF || asleep) return;    /* the receiver only takes its messages */
    int function = q[3] >> 4;
    uint8_t a[20] = { 0x11, q[1], q[2], q[3], q[4], q[5], q[6] };
    if (q[2] == 0 && function == 0) {                /* root: GetFeature */
        int feature = q[4] << 8 | q[5];
        a[4] = feature == 0x1B04 ? IDX_REPROG : feature == 0x1A00 ? IDX_HAPTIC : 0;
        a[5] = a[6] = 0;
    } else if (q[2] == 0 && function == 1) {         /* root: ping, echoed */
    } else if (q[2] == IDX_REPROG && function == 3) { /* SetCidReporting */
        if ((q[4] << 8 | q[5]) == POINTER_CID && (q[6] & 0x02) && diverted != (q[6] & 0x01)) {
            diverted = q[6] & 0x01;
            say("control %d %s", POINTER_CID, diverted ? "diverted" : "released");
        }
    } else if (q[2] == IDX_HAPTIC && function == 1) {
        say("vibrate length=%d intensity=%d", q[4], q[6]);
    } else {                                         /* HID++ error: invalid function */
        uint8_t e[20] = { 0x11, q[1], 0xFF, q[2], q[3], 0x07 };
        memcpy(a, e, sizeof a);
    }
    post_report(a);
}

/* A button down+up from a mouse; then, once its WM_INPUT was read, the low-level hook. */
static void click(const struct device *d, const char *who)
{
    long seq = post_mouse(d, 0, 0, 0x0003);
    for (int i = 0; seq >= 0 && i < 200; i++) {
        pthread_mutex_lock(&packet_lock);
        int done = packets[seq % SLOTS].seq != seq || packets[seq % SLOTS].consumed;
        pthread_mutex_unlock(&packet_lock);
        if (done) break;
        usleep(10000);
    }
    usleep(100000);                                  /* the handler reports the source meanwhile */
    HOOKPROC proc = hook;
    if (!proc) { say("%s click: no mouse hook set", who); return; }
    for (int up = 0; up < 2; up++) {
        uint8_t info[32] = { 0 };                    /* MSLLHOOKSTRUCT */
        intptr_t result = proc(0, up ? 0x202 : 0x201, (intptr_t)info);
        say("%s click: button %s %s", who, up ? "up" : "down", result ? "swallowed" : "passed");
    }
}

static void command(char *line)
{
    int dx = 0, dy = 0;
    line[strcspn(line, "\r\n")] = 0;
    if (!strcmp(line, "press")) {
        if (diverted) notify(0x00, POINTER_CID, 0); else post_mouse(&devices[PRESENTER_MOUSE], 0, 0, 0);
    } else if (sscanf(line, "move %d %d", &dx, &dy) == 2) {
        if (diverted) notify(0x10, dx, dy); else post_mouse(&devices[PRESENTER_MOUSE], dx, dy, 0);
    } else if (!strcmp(line, "release")) {
        if (diverted) notify(0x00, 0, 0); else post_mouse(&devices[PRESENTER_MOUSE], 0, 0, 0);
    } else if (!strcmp(line, "click")) {
        click(&devices[PRESENTER_MOUSE], "presenter");
    } else if (!strcmp(line, "otherclick")) {
        click(&devices[OTHER_MOUSE], "other mouse");
    } else if (!strcmp(line, "lapse")) {
        diverted = 0;
    } else if (!strcmp(line, "sleep") || !strcmp(line, "wake")) {
        asleep = line[0] == 's';
    } else if (line[0]) {
        say("unknown command: %s", line);
        return;
    }
    if (line[0]) say("spotlight: %s", line);
}

static void *control_loop(void *unused)
{
    const char *path = getenv("POINTERLIMITER_SPOTLIGHT");
    if (!path) path = "/tmp/pointerlimiter-spotlight";
    unlink(path);
    FILE *f = NULL;
    if (mkfifo(path, 0600) == 0) {
        int fd = open(path, O_RDWR);                 /* also a writer, so reads never see EOF */
        f = fd >= 0 ? fdopen(fd, "r") : NULL;
    }
    if (!f) { say("cannot serve %s: %s", path, strerror(errno)); return unused; }
    say("simulated presenter: commands through %s", path);
    char line[128];
    while (fgets(line, sizeof line, f)) command(line);
    return unused;
}

/* ---------------------------------------------------------------- user32: Raw Input */

static void start_control(void)
{
    pthread_t thread;
    if (pthread_create(&thread, NULL, control_loop, NULL) == 0) pthread_detach(thread);
}

int RegisterRawInputDevices(const uint8_t *list, uint32_t count, uint32_t size)
{
    static pthread_once_t once = PTHREAD_ONCE_INIT;
    for (uint32_t i = 0; i < count; i++) {
        const uint8_t *r = list + i * size;
        uint16_t page = *(const uint16_t *)r, usage = *(const uint16_t *)(r + 2);
        uint32_t flags = *(const uint32_t *)(r + 4);
        unsigned long hwnd = *(const unsigned long *)(r + 8);
        int free_slot = -1, j;
        for (j = 0; j < 16; j++) {
            if (registrations[j].hwnd && registrations[j].page == page && registrations[j].usage == usage) break;
            if (!registrations[j].hwnd && free_slot < 0) free_slot = j;
        }
        if (j == 16) j = free_slot;
        if (j < 0) continue;
        registrations[j].page = page;
        registrations[j].usage = usage;
        registrations[j].hwnd = (flags & 0x01) ? 0 : hwnd;   /* RIDEV_REMOVE */
    }
    pthread_once(&once, start_control);
    return 1;
}

uint32_t GetRawInputData(intptr_t handle, uint32_t command, uint8_t *data, uint32_t *size, uint32_t header)
{
    long seq = (long)handle - LPARAM_BASE;
    pthread_mutex_lock(&packet_lock);
    int slot = (int)(seq % SLOTS);
    uint32_t result = (uint32_t)-1;
    if (seq < 0 || packets[slot].seq != seq || command != 0x10000003) errno = ERROR_INVALID_HANDLE;
    else if (!data) { *size = packets[slot].size; result = 0; }
    else if (*size < packets[slot].size) errno = ERROR_INSUFFICIENT_BUFFER;
    else {
        memcpy(data, packets[slot].data, packets[slot].size);
        packets[slot].consumed = 1;
        result = packets[slot].size;
    }
    pthread_mutex_unlock(&packet_lock);
    (void)header;
    return result;
}

uint32_t GetRawInputDeviceList(uint8_t *list, uint32_t *count, uint32_t size)
{
    if (!list) { *count = NDEV; return 0; }
    if (*count < NDEV) { *count = NDEV; errno = ERROR_INSUFFICIENT_BUFFER; return (uint32_t)-1; }
    for (int i = 0; i < NDEV; i++) {
        memcpy(list + i * size, &devices[i].handle, sizeof(void *));
        memcpy(list + i * size + sizeof(void *), &devices[i].type, 4);
    }
    return NDEV;
}

uint32_t GetRawInputDeviceInfoW(intptr_t handle, uint32_t command, void *data, uint32_t *size)
{
    const struct device *d = device_of(handle);
    if (!d) { errno = ERROR_INVALID_HANDLE; return (uint32_t)-1; }
    uint32_t need = command == 0x20000007 ? (uint32_t)strlen(d->path) + 1 : 32;
    if (!data) { *size = need; return 0; }
    if (*size < need) { *size = need; errno = ERROR_INSUFFICIENT_BUFFER; return (uint32_t)-1; }
    if (command == 0x20000007) { widen(data, d->path, need); return need; }   /* RIDI_DEVICENAME */
    uint32_t info[8] = { 32, d->type };                                        /* RIDI_DEVICEINFO */
    if (d->type == 0) { info[2] = 1; info[3] = 5; info[4] = 125; }
    else { info[2] = d->vid; info[3] = d->pid; info[4] = 0x1201; info[5] = d->page | (uint32_t)d->usage << 16; }
    memcpy(data, info, sizeof info);
    return 32;
}

/* ---------------------------------------------------------------- user32: timers and hooks */

static struct { unsigned long hwnd; uintptr_t id; uint32_t ms; struct timespec due; } timers[16];
static pthread_mutex_t timer_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t timer_changed = PTHREAD_COND_INITIALIZER;

static int before(struct timespec a, struct timespec b)
{
    return a.tv_sec < b.tv_sec || (a.tv_sec == b.tv_sec && a.tv_nsec < b.tv_nsec);
}

static struct timespec later(uint32_t ms)
{
    struct timespec t;
    clock_gettime(CLOCK_REALTIME, &t);
    t.tv_sec += ms / 1000;
    t.tv_nsec += (long)(ms % 1000) * 1000000;
    if (t.tv_nsec >= 1000000000) { t.tv_sec++; t.tv_nsec -= 1000000000; }
    return t;
}

static void *timer_loop(void *unused)
{
    pthread_mutex_lock(&timer_lock);
    for (;;) {
        struct timespec now = later(0), next = later(60000);
        for (int i = 0; i < 16; i++) {
            if (!timers[i].hwnd) continue;
            if (!before(now, timers[i].due)) {
                timers[i].due = later(timers[i].ms);
                post_message(timers[i].hwnd, WM_TIMER, (long)timers[i].id, 0);
            }
            if (before(timers[i].due, next)) next = timers[i].due;
        }
        pthread_cond_timedwait(&timer_changed, &timer_lock, &next);
    }
    return unused;
}

uintptr_t SetTimer(unsigned long hwnd, uintptr_t id, uint32_t ms, void *function)
{
    static int started;
    int slot = -1;
    (void)function;
    pthread_mutex_lock(&timer_lock);
    if (!started) {
        pthread_t thread;
        started = pthread_create(&thread, NULL, timer_loop, NULL) == 0;
        if (started) pthread_detach(thread);
    }
    for (int i = 0; i < 16; i++) {
        if (timers[i].hwnd == hwnd && timers[i].id == id) { slot = i; break; }
        if (!timers[i].hwnd && slot < 0) slot = i;
    }
    if (slot >= 0) {
        timers[slot].hwnd = hwnd;
        timers[slot].id = id;
        timers[slot].ms = ms;
        timers[slot].due = later(ms);
        pthread_cond_signal(&timer_changed);
    }
    pthread_mutex_unlock(&timer_lock);
    return slot >= 0 ? (id ? id : 1) : 0;
}

int KillTimer(unsigned long hwnd, uintptr_t id)
{
    int found = 0;
    pthread_mutex_lock(&timer_lock);
    for (int i = 0; i < 16; i++)
        if (timers[i].hwnd == hwnd && timers[i].id == id) { timers[i].hwnd = 0; found = 1; }
    pthread_mutex_unlock(&timer_lock);
    return found;
}

void *SetWindowsHookExW(int id, HOOKPROC proc, void *module, uint32_t thread)
{
    (void)module; (void)thread;
    if (id != 14) { errno = 87; return NULL; }      /* only WH_MOUSE_LL */
    hook = proc;
    return (void *)0x4B00;
}

int UnhookWindowsHookEx(void *h) { hook = NULL; return h != NULL; }
intptr_t CallNextHookEx(void *h, int code, uintptr_t wParam, intptr_t lParam) { (void)h; (void)code; (void)wParam; (void)lParam; return 0; }
void *GetModuleHandleW(const WCHAR *name) { (void)name; return (void *)0x400000; }

/* ---------------------------------------------------------------- user32: windows and displays */

static Window find_class(Window w, const char *cls, int depth)
{
    XClassHint hint;
    if (XGetClassHint(dpy, w, &hint)) {
        int match = (hint.res_class && !strcmp(hint.res_class, cls)) || (hint.res_name && !strcmp(hint.res_name, cls));
        XFree(hint.res_name);
        XFree(hint.res_class);
        if (match) return w;
    }
    Window root, parent, *children = NULL, found = 0;
    unsigned int n = 0;
    if (depth < 4 && XQueryTree(dpy, w, &root, &parent, &children, &n))
        for (unsigned int i = 0; i < n && !found; i++) found = find_class(children[i], cls, depth + 1);
    if (children) XFree(children);
    return found;
}

unsigned long FindWindowW(const WCHAR *className, const WCHAR *windowName)
{
    char cls[256];
    Window found = 0;
    (void)windowName;
    narrow(className, cls, sizeof cls);
    pthread_mutex_lock(&xlock);
    if (x()) found = find_class(DefaultRootWindow(dpy), cls, 0);
    pthread_mutex_unlock(&xlock);
    return found;
}

unsigned long GetForegroundWindow(void)
{
    Window focus = 0;
    int revert;
    pthread_mutex_lock(&xlock);
    if (x()) XGetInputFocus(dpy, &focus, &revert);
    pthread_mutex_unlock(&xlock);
    return focus == PointerRoot ? 0 : focus;
}

/* The _NET_WM_PID of the window or of the nearest ancestor that has one. */
uint32_t GetWindowThreadProcessId(unsigned long hwnd, uint32_t *pid)
{
    uint32_t found = 0;
    pthread_mutex_lock(&xlock);
    Atom property = x() ? XInternAtom(dpy, "_NET_WM_PID", False) : 0;
    for (Window w = hwnd; property && w && !found; ) {
        Atom type;
        int format;
        unsigned long items, rest;
        unsigned char *value = NULL;
        if (XGetWindowProperty(dpy, w, property, 0, 1, False, XA_CARDINAL, &type, &format, &items, &rest, &value) == Success && value && items)
            found = (uint32_t)*(unsigned long *)value;
        if (value) XFree(value);
        Window root = 0, parent = 0, *children = NULL;
        unsigned int n;
        if (!found && XQueryTree(dpy, w, &root, &parent, &children, &n) && children) XFree(children);
        w = parent == root ? 0 : parent;
    }
    pthread_mutex_unlock(&xlock);
    if (pid) *pid = found;
    return found ? 1 : 0;
}

/* DISPLAY_DEVICEW: cb, DeviceName[32], DeviceString[128], StateFlags, DeviceID[128], DeviceKey[128]. */
int EnumDisplayDevicesW(const WCHAR *device, uint32_t index, uint8_t *info, uint32_t flags)
{
    char name[64], text[128];
    int heads = 0, head = -1;
    (void)flags;
    narrow(device, name, sizeof name);
    size_t digits = strlen(name);
    while (digits > 0 && name[digits - 1] >= '0' && name[digits - 1] <= '9') digits--;
    if (device && name[digits]) head = atoi(name + digits);
    pthread_mutex_lock(&xlock);
    XineramaScreenInfo *screens = x() ? XineramaQueryScreens(dpy, &heads) : NULL;
    int ok = screens && index == 0 && head >= 0 && head < heads;
    if (ok) {
        memset(info + 4, 0, 836);
        snprintf(text, sizeof text, "%s\\Monitor0", name);
        widen((WCHAR *)(info + 4), text, 32);
        snprintf(text, sizeof text, "X screen %d", head);
        widen((WCHAR *)(info + 68), text, 128);
        *(uint32_t *)(info + 324) = head == 0 ? 5 : 1;   /* attached, primary */
        snprintf(text, sizeof text, "MONITOR\\XSCREEN%d\\0000", head);
        widen((WCHAR *)(info + 328), text, 128);
    }
    if (screens) XFree(screens);
    pthread_mutex_unlock(&xlock);
    return ok;
}

/* ---------------------------------------------------------------- gdi32 and layered windows */

struct bitmap { int width, height; uint8_t *bits; };
struct memory_dc { struct bitmap *selected; };
#define STOCK_BITMAP ((void *)0x5700)

void *GetDC(unsigned long hwnd) { (void)hwnd; return (void *)0xDC00; }
int ReleaseDC(unsigned long hwnd, void *hdc) { (void)hwnd; (void)hdc; return 1; }
void *CreateCompatibleDC(void *hdc) { (void)hdc; return calloc(1, sizeof(struct memory_dc)); }
int DeleteDC(void *hdc) { free(hdc); return 1; }

/* BITMAPINFOHEADER: biWidth at 4, biHeight at 8 (negative: top-down). 32-bit BGRA only. */
void *CreateDIBSection(void *hdc, const uint8_t *header, uint32_t usage, void **bits, void *section, uint32_t offset)
{
    (void)hdc; (void)usage; (void)section; (void)offset;
    struct bitmap *b = calloc(1, sizeof *b);
    b->width = *(const int32_t *)(header + 4);
    b->height = abs(*(const int32_t *)(header + 8));
    b->bits = calloc((size_t)b->width * b->height, 4);
    *bits = b->bits;
    return b;
}

void *SelectObject(void *hdc, void *object)
{
    struct memory_dc *dc = hdc;
    void *old = dc->selected ? (void *)dc->selected : STOCK_BITMAP;
    dc->selected = object == STOCK_BITMAP ? NULL : object;
    return old;
}

int DeleteObject(void *object)
{
    struct bitmap *b = object;
    if (object == STOCK_BITMAP) return 1;
    free(b->bits);
    free(b);
    return 1;
}

/* Per layered window: the screen beneath it and the child window that shows the result. */
static struct { unsigned long hwnd; Window child; XImage *beneath; int x, y, w, h; } layers[8];

int UpdateLayeredWindow(unsigned long hwnd, void *hdcDst, const POINT *dst, const int32_t *size, void *hdcSrc,
                        const POINT *src, uint32_t key, const uint8_t *blend, uint32_t flags)
{
    struct memory_dc *dc = hdcSrc;
    struct bitmap *b = dc ? dc->selected : NULL;
    int w = size ? size[0] : 0, h = size ? size[1] : 0, sx = src ? src->x : 0, sy = src ? src->y : 0;
    (void)hdcDst; (void)key; (void)blend; (void)flags;
    if (!b || w <= 0 || h <= 0 || sx + w > b->width || sy + h > b->height) return 0;
    pthread_mutex_lock(&xlock);
    int i = 0, ok = 0;
    while (i < 7 && layers[i].hwnd && layers[i].hwnd != hwnd) i++;
    XWindowAttributes wa;
    if (!x() || !XGetWindowAttributes(dpy, hwnd, &wa)) goto done;
    if (layers[i].hwnd != hwnd) {
        if (layers[i].beneath) XDestroyImage(layers[i].beneath);
        memset(&layers[i], 0, sizeof layers[i]);
        layers[i].hwnd = hwnd;
    }
    /* The screen beneath is taken while the window is not shown, and again when it moved. */
    if (wa.map_state != IsViewable || !layers[i].beneath || layers[i].x != dst->x || layers[i].y != dst->y
        || layers[i].w != w || layers[i].h != h) {
        if (layers[i].beneath) XDestroyImage(layers[i].beneath);
        layers[i].beneath = XGetImage(dpy, DefaultRootWindow(dpy), dst->x, dst->y, w, h, AllPlanes, ZPixmap);
        layers[i].x = dst->x; layers[i].y = dst->y; layers[i].w = w; layers[i].h = h;
    }
    XImage *beneath = layers[i].beneath;
    if (!beneath || beneath->bits_per_pixel != 32) { say("UpdateLayeredWindow: no 32-bit screen image"); goto done; }
    uint32_t *out = malloc((size_t)w * h * 4);
    for (int y = 0; y < h; y++) {
        const uint8_t *s = b->bits + ((size_t)(sy + y) * b->width + sx) * 4;
        const uint32_t *under = (const uint32_t *)(beneath->data + (size_t)y * beneath->bytes_per_line);
        for (int px = 0; px < w; px++, s += 4) {
            uint32_t u = under[px], keep = 255 - s[3];   /* premultiplied "over" */
            uint32_t r = s[2] + ((u >> 16 & 255) * keep) / 255, g = s[1] + ((u >> 8 & 255) * keep) / 255, bl = s[0] + ((u & 255) * keep) / 255;
            out[(size_t)y * w + px] = (r > 255 ? 255 : r) << 16 | (g > 255 ? 255 : g) << 8 | (bl > 255 ? 255 : bl);
        }
    }
    XImage *image = XCreateImage(dpy, wa.visual, wa.depth, ZPixmap, 0, (char *)out, w, h, 32, 0);
    Pixmap pixmap = XCreatePixmap(dpy, hwnd, w, h, wa.depth);
    GC gc = XCreateGC(dpy, pixmap, 0, NULL);
    XPutImage(dpy, pixmap, gc, image, 0, 0, 0, 0, w, h);
    XFreeGC(dpy, gc);
    XDestroyImage(image);
    if (!layers[i].child) {
        layers[i].child = XCreateSimpleWindow(dpy, hwnd, 0, 0, w, h, 0, 0, 0);
        XMapWindow(dpy, layers[i].child);
    }
    XMoveResizeWindow(dpy, layers[i].child, 0, 0, w, h);
    XSetWindowBackgroundPixmap(dpy, layers[i].child, pixmap);
    XFreePixmap(dpy, pixmap);
    XClearWindow(dpy, layers[i].child);
    XFlush(dpy);
    ok = 1;
done:
    pthread_mutex_unlock(&xlock);
    return ok;
}

/* ---------------------------------------------------------------- kernel32 and hid.dll */

intptr_t CreateFileW(const WCHAR *name, uint32_t access, uint32_t share, void *security, uint32_t creation,
                     uint32_t flags, void *template_file)
{
    char path[256];
    (void)access; (void)share; (void)security; (void)creation; (void)flags; (void)template_file;
    narrow(name, path, sizeof path);
    for (int i = 0; i < NDEV; i++)
        if (devices[i].type == 2 && !strcasecmp(path, devices[i].path)) return FILE_HANDLE(i);
    errno = 2;                                       /* ERROR_FILE_NOT_FOUND */
    return -1;
}

int WriteFile(intptr_t file, const uint8_t *buffer, uint32_t count, uint32_t *written, void *overlapped)
{
    (void)overlapped;
    if (!device_of(file) || file < FILE_HANDLE(0)) { errno = ERROR_INVALID_HANDLE; return 0; }
    hidpp_request(buffer, count);
    if (written) *written = count;
    return 1;
}

int CloseHandle(intptr_t handle) { return handle != -1; }

int HidD_SetOutputReport(intptr_t file, const uint8_t *report, uint32_t length)
{
    uint32_t written;
    return WriteFile(file, report, length, &written, NULL);
}

int HidD_GetPreparsedData(intptr_t file, intptr_t *preparsed)
{
    if (!device_of(file)) { errno = ERROR_INVALID_HANDLE; return 0; }
    *preparsed = file;
    return 1;
}

int HidD_FreePreparsedData(intptr_t preparsed) { (void)preparsed; return 1; }

/* HIDP_CAPS: Usage, UsagePage, InputReportByteLength, OutputReportByteLength, ... */
int32_t HidP_GetCaps(intptr_t preparsed, uint8_t *caps)
{
    const struct device *d = device_of(preparsed);
    if (!d) return (int32_t)0xC0110001;             /* HIDP_STATUS_INVALID_PREPARSED_DATA */
    uint16_t values[4] = { d->usage, d->page, d->outlen, d->outlen };
    memset(caps, 0, 64);
    memcpy(caps, values, sizeof values);
    return 0x110000;                                 /* HIDP_STATUS_SUCCESS */
}
