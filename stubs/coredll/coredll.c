/* Stand-in for a Windows CE device's coredll.dll and toolhelp.dll, in one shared library.
 * It keeps a small table of processes, windows and modules read from a text file (device.txt,
 * or the file named by COREDLL_DEVICE) and answers the calls that lorsaRel makes from it.
 * It is no device: it does only what those calls need. See ../../README.md. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define MAX_ITEMS 64
#define MAX_TEXT 256
#define MAX_LONGS 8

typedef struct { intptr_t handle; char name[MAX_TEXT]; } Module;
typedef struct { int pid; char name[MAX_TEXT]; } Process;
typedef struct {
    intptr_t hwnd, parent;
    char cls[MAX_TEXT], title[MAX_TEXT];
    int visible, rect[4];
    int nlongs, long_index[MAX_LONGS], long_value[MAX_LONGS];
} Window;
typedef struct { int count, next; Process items[MAX_ITEMS]; } Snapshot;

static int loaded, have_power, ac_line, battery;
static Module modules[MAX_ITEMS];
static Process processes[MAX_ITEMS];
static Window windows[MAX_ITEMS]; /* z-order: among siblings, the earlier the higher */
static int nmodules, nprocesses, nwindows;
static intptr_t active;
static struct timespec started;

static void copy_text(char *to, const char *from) {
    strncpy(to, from ? from : "", MAX_TEXT - 1);
    to[MAX_TEXT - 1] = 0;
}

/* Splits line at tabs into at most max fields; returns how many. */
static int split(char *line, char **fields, int max) {
    int n = 0;
    line[strcspn(line, "\r\n")] = 0;
    while (n < max) {
        fields[n++] = line;
        line = strchr(line, '\t');
        if (!line) break;
        *line++ = 0;
    }
    return n;
}

static void load(void) {
    char path[4096], line[1024], *f[10];
    const char *name = getenv("COREDLL_DEVICE");
    Dl_info info;
    FILE *file;
    if (!name || !*name) {
        strcpy(path, "device.txt");
        if (dladdr((void *)load, &info) && info.dli_fname && strrchr(info.dli_fname, '/'))
            snprintf(path, sizeof path, "%.*s/device.txt",
                     (int)(strrchr(info.dli_fname, '/') - info.dli_fname), info.dli_fname);
        name = path;
    }
    loaded = 1;
    have_power = nmodules = nprocesses = nwindows = 0;
    active = 0;
    clock_gettime(CLOCK_MONOTONIC, &started);
    file = fopen(name, "r");
    if (!file) {
        fprintf(stderr, "coredll stand-in: cannot read device file %s\n", name);
        return;
    }
    while (fgets(line, sizeof line, file)) {
        int n;
        if (line[0] == '#' || line[0] == '\n' || line[0] == '\r' || !line[0]) continue;
        n = split(line, f, 10);
        if (!strcmp(f[0], "power") && n >= 3) {
            have_power = 1;
            ac_line = atoi(f[1]);
            battery = atoi(f[2]);
        } else if (!strcmp(f[0], "module") && n >= 3 && nmodules < MAX_ITEMS) {
            modules[nmodules].handle = atol(f[1]);
            copy_text(modules[nmodules++].name, f[2]);
        } else if (!strcmp(f[0], "process") && n >= 3 && nprocesses < MAX_ITEMS) {
            processes[nprocesses].pid = atoi(f[1]);
            copy_text(processes[nprocesses++].name, f[2]);
        } else if (!strcmp(f[0], "window") && n >= 10 && nwindows < MAX_ITEMS) {
            Window *w = &windows[nwindows++];
            memset(w, 0, sizeof *w);
            w->hwnd = atol(f[1]);
            w->parent = atol(f[2]);
            copy_text(w->cls, f[3]);
            copy_text(w->title, f[4]);
            w->visible = atoi(f[5]);
            for (int i = 0; i < 4; i++) w->rect[i] = atoi(f[6 + i]);
        }
    }
    fclose(file);
}

static int window_index(intptr_t hwnd) {
    if (!loaded) load();
    for (int i = 0; i < nwindows; i++)
        if (hwnd && windows[i].hwnd == hwnd) return i;
    return -1;
}

static Window *find_window(intptr_t hwnd) {
    int i = window_index(hwnd);
    return i < 0 ? NULL : &windows[i];
}

/* Takes window i out of the z-order and puts it back at position to (counted without it). */
static void move_window(int i, int to) {
    Window w = windows[i];
    memmove(&windows[i], &windows[i + 1], (nwindows - i - 1) * sizeof w);
    memmove(&windows[to + 1], &windows[to], (nwindows - 1 - to) * sizeof w);
    windows[to] = w;
}

static void destroy_window(intptr_t hwnd) {
    int i;
    for (i = 0; i < nwindows; i++)
        if (windows[i].parent == hwnd) {
            destroy_window(windows[i].hwnd);
            i = -1; /* a child's own children may have stood anywhere: look again */
        }
    i = window_index(hwnd);
    if (i < 0) return;
    memmove(&windows[i], &windows[i + 1], (nwindows - i - 1) * sizeof windows[0]);
    nwindows--;
    if (active == hwnd) active = 0;
}

static int copy_out(const char *text, char *buf, int cch) {
    int n = (int)strlen(text);
    if (cch <= 0) return 0;
    if (n > cch - 1) n = cch - 1;
    memcpy(buf, text, n);
    buf[n] = 0;
    return n;
}

/* ---- coredll: windows ---- */

intptr_t FindWindow(const char *cls, const char *title) {
    if (!loaded) load();
    for (int i = 0; i < nwindows; i++) {
        Window *w = &windows[i];
        if (!w->parent && (!cls || !strcmp(cls, w->cls)) && (!title || !strcmp(title, w->title)))
            return w->hwnd;
    }
    return 0;
}

int GetWindowText(intptr_t h, char *buf, int cch) {
    Window *w = find_window(h);
    return w ? copy_out(w->title, buf, cch) : 0;
}

int GetClassName(intptr_t h, char *buf, int cch) {
    Window *w = find_window(h);
    return w ? copy_out(w->cls, buf, cch) : 0;
}

int SetWindowText(intptr_t h, const char *text, int cch) {
    Window *w = find_window(h);
    (void)cch;
    if (!w) return 0;
    copy_text(w->title, text);
    return 1;
}

int GetWindowLongW(intptr_t h, int index) {
    Window *w = find_window(h);
    if (w)
        for (int i = 0; i < w->nlongs; i++)
            if (w->long_index[i] == index) return w->long_value[i];
    return 0;
}

int SetWindowLongW(intptr_t h, int index, int value) {
    Window *w = find_window(h);
    int i, before;
    if (!w) return 0;
    for (i = 0; i < w->nlongs && w->long_index[i] != index; i++) {}
    if (i == MAX_LONGS) return 0;
    if (i == w->nlongs) {
        w->nlongs++;
        w->long_index[i] = index;
        w->long_value[i] = 0;
    }
    before = w->long_value[i];
    w->long_value[i] = value;
    return before;
}

int SetWindowPos(intptr_t h, int after, int x, int y, int cx, int cy, int flags) {
    int i = window_index(h), to, left, top, width, height;
    Window *w;
    if (i < 0) return 0;
    w = &windows[i];
    left = flags & 2 ? w->rect[0] : x; /* SWP_NOMOVE keeps the place */
    top = flags & 2 ? w->rect[1] : y;
    width = flags & 1 ? w->rect[2] - w->rect[0] : cx; /* SWP_NOSIZE keeps the size */
    height = flags & 1 ? w->rect[3] - w->rect[1] : cy;
    w->rect[0] = left;
    w->rect[1] = top;
    w->rect[2] = left + width;
    w->rect[3] = top + height;
    if (!(flags & 4)) { /* SWP_NOZORDER keeps the z-order */
        if (after == 0) to = 0;
        else if (after == 1) to = nwindows - 1;
        else {
            to = window_index(after);
            if (to < 0 || to == i) return 1;
            if (to < i) to++; /* just behind it, counted without h */
        }
        move_window(i, to);
    }
    return 1;
}

int GetWindowRect(intptr_t h, int *rect) {
    Window *w = find_window(h);
    if (!w) return 0;
    memcpy(rect, w->rect, sizeof w->rect);
    return 1;
}

intptr_t GetParent(intptr_t h) {
    Window *w = find_window(h);
    return w ? w->parent : 0;
}

int IsWindow(intptr_t h) { return find_window(h) != NULL; }

int IsWindowVisible(intptr_t h) {
    Window *w = find_window(h);
    if (!w || !w->visible) return 0;
    return w->parent ? IsWindowVisible(w->parent) : 1;
}

int ShowWindow(intptr_t h, int cmd) {
    Window *w = find_window(h);
    int before;
    if (!w) return 0;
    before = w->visible != 0;
    w->visible = cmd != 0; /* SW_HIDE is 0 */
    return before;
}

int GetWindow(intptr_t h, int cmd) {
    int i = window_index(h), j;
    if (i < 0) return 0;
    if (cmd == 0 || cmd == 2) { /* GW_HWNDFIRST, GW_HWNDNEXT */
        for (j = cmd == 0 ? 0 : i + 1; j < nwindows; j++)
            if (windows[j].parent == windows[i].parent) return (int)windows[j].hwnd;
    } else if (cmd == 5) { /* GW_CHILD */
        for (j = 0; j < nwindows; j++)
            if (windows[j].parent == h) return (int)windows[j].hwnd;
    }
    return 0;
}

int PostMessage(intptr_t h, int msg, int wParam, int lParam) {
    (void)wParam;
    (void)lParam;
    if (!find_window(h)) return 0;
    if (msg == 0x10) destroy_window(h); /* WM_CLOSE, with no handler of the window's own */
    return 1;
}

int SetForegroundWindow(intptr_t h) {
    int i = window_index(h);
    if (i < 0) return 0;
    active = h;
    move_window(i, 0);
    return 1;
}

intptr_t GetActiveWindow(void) {
    if (!loaded) load();
    return active;
}

/* ---- coredll: modules, system, power ---- */

intptr_t GetModuleHandle(const char *name) {
    if (!loaded) load();
    for (int i = 0; i < nmodules; i++)
        if (!name || !strcasecmp(name, modules[i].name)) return modules[i].handle;
    return 0;
}

int KernelIoControl(int code, void *in, int in_size, void *out, int out_size, int *returned) {
    (void)in, (void)in_size, (void)out, (void)out_size, (void)returned;
    if (code != 0x0101003C) return 0; /* IOCTL_HAL_REBOOT */
    load();
    return 1;
}

int MessageBeep(int type) {
    fprintf(stderr, "MessageBeep %d\n", type);
    return 1;
}

int GetTickCount(void) {
    struct timespec now;
    if (!loaded) load();
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int)((now.tv_sec - started.tv_sec) * 1000 + (now.tv_nsec - started.tv_nsec) / 1000000);
}

/* The whole SYSTEM_POWER_STATUS_EX, 24 bytes: main battery, then the backup battery (unknown). */
int GetSystemPowerStatusEx(unsigned char *ps, int update) {
    int unknown = -1;
    (void)update;
    if (!loaded) load();
    memset(ps, 0, 24);
    ps[0] = have_power ? ac_line : 255;
    ps[2] = have_power ? battery : 255;
    memcpy(ps + 4, &unknown, 4);
    memcpy(ps + 8, &unknown, 4);
    ps[14] = 255;
    memcpy(ps + 16, &unknown, 4);
    memcpy(ps + 20, &unknown, 4);
    return 1;
}

/* ---- coredll: processes ---- */

intptr_t OpenProcess(int access, int inherit, int pid) {
    (void)access;
    (void)inherit;
    if (!loaded) load();
    for (int i = 0; i < nprocesses; i++)
        if (pid && processes[i].pid == pid) return pid;
    return 0;
}

int TerminateProcess(intptr_t h, int code) {
    (void)code;
    if (!loaded) load();
    for (int i = 0; i < nprocesses; i++)
        if (h && processes[i].pid == h) {
            memmove(&processes[i], &processes[i + 1], (nprocesses - i - 1) * sizeof processes[0]);
            nprocesses--;
            return 1;
        }
    return 0;
}

int CloseHandle(intptr_t h) {
    (void)h;
    return 1;
}

/* ---- toolhelp ---- */

intptr_t CreateToolhelp32Snapshot(int flags, int pid) {
    Snapshot *s = malloc(sizeof *s);
    (void)flags;
    (void)pid;
    if (!loaded) load();
    s->count = nprocesses;
    s->next = 0;
    memcpy(s->items, processes, sizeof processes);
    return (intptr_t)s;
}

/* Fills the 564-byte record: dwSize at 0, pid at 8, the exe name in UTF-16 at 36. */
static int fill_entry(Snapshot *s, unsigned char *buf) {
    int size = 564;
    const char *name;
    if (!s || s->next >= s->count) return 0;
    memset(buf, 0, size);
    memcpy(buf, &size, 4);
    memcpy(buf + 8, &s->items[s->next].pid, 4);
    name = s->items[s->next++].name;
    for (int i = 0; name[i] && i < 259; i++) buf[36 + 2 * i] = (unsigned char)name[i];
    return 1;
}

int Process32First(intptr_t snap, unsigned char *buf) {
    Snapshot *s = (Snapshot *)snap;
    if (s) s->next = 0;
    return fill_entry(s, buf);
}

int Process32Next(intptr_t snap, unsigned char *buf) { return fill_entry((Snapshot *)snap, buf); }

int CloseToolhelp32Snapshot(intptr_t snap) {
    free((Snapshot *)snap);
    return 1;
}
