/*
 * Stand-in for Windows' window manager (user32.dll / kernel32.dll) off Windows.
 * Built as libuser32.so and libkernel32.so beside MorseRunnerStub.exe, so that
 * Mono loads it in place of the Win32 functions MorseRunnerStub.Native declares.
 * It keeps windows, a posted-message queue, timers and a message loop. Windows
 * are shared between processes through a folder (OPENSHACK_WINDOWS_DIR, default
 * /tmp/openshack-windows): one file per window (owner pid, class, title) and one
 * unix socket per process, so FindWindow / PostMessage / SendMessage from another
 * process (stubs/n1mm-sender) reach the window. A sent message runs the window
 * procedure inside the owner's GetMessage, as on Windows; WM_COPYDATA carries its
 * bytes over to the owner's memory.
 * As libkernel32.so beside OpenShack.exe it serves WritePrivateProfileStringW, with which
 * OpenShack switches on N1MM+'s Contact Broadcast in N1MM Logger.ini.
 */
#include <dirent.h>
#include <errno.h>
#include <poll.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

typedef intptr_t (*WNDPROC)(void *hwnd, uint32_t msg, intptr_t wParam, intptr_t lParam);
typedef struct {
    uint32_t style; WNDPROC lpfnWndProc; int cbClsExtra, cbWndExtra;
    void *hInstance, *hIcon, *hCursor, *hbrBackground;
    const uint16_t *lpszMenuName, *lpszClassName;
} WNDCLASSW;
typedef struct { void *hwnd; uint32_t message; intptr_t wParam, lParam; uint32_t time; int32_t x, y; } MSG;
typedef struct { intptr_t dwData; uint32_t cbData; void *lpData; } COPYDATASTRUCT;
/* What travels over a socket: kind 0 = posted, 1 = sent (the answer goes back). */
typedef struct { int32_t kind; uint32_t msg; int64_t hwnd, wParam, lParam, dwData; uint32_t cb; } PACKET;

#define WM_QUIT 0x0012
#define WM_CREATE 0x0001
#define WM_COPYDATA 0x004A
#define WM_KEYDOWN 0x0100
#define WM_CHAR 0x0102
#define WM_TIMER 0x0113

static struct { char name[128]; WNDPROC proc; } classes[16];
static int nclasses;
static struct { intptr_t hwnd; WNDPROC proc; } windows[64];
static int nwindows;
static MSG queue[256];
static int qhead, qcount;
static struct { intptr_t hwnd, id; long interval, due; } timers[16];
static int ntimers;
static int quit, listenfd = -1;
static char instance;

static const char *dir(void) {
    const char *d = getenv("OPENSHACK_WINDOWS_DIR");
    return d && *d ? d : "/tmp/openshack-windows";
}

static long now_ms(void) {
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000L + ts.tv_nsec / 1000000L;
}

/* UTF-16 to a C string; the names used here are ASCII, anything else reads as '?'. */
static void narrow(const uint16_t *w, char *out, size_t size) {
    size_t i = 0;
    for (; w && w[i] && i + 1 < size; i++) out[i] = w[i] < 0x80 ? (char)w[i] : '?';
    out[i] = 0;
}

static void socket_path(struct sockaddr_un *a, long pid) {
    memset(a, 0, sizeof *a);
    a->sun_family = AF_UNIX;
    snprintf(a->sun_path, sizeof a->sun_path, "%s/%ld.sock", dir(), pid);
}

static WNDPROC local_proc(intptr_t hwnd) {
    for (int i = 0; i < nwindows; i++) if (windows[i].hwnd == hwnd) return windows[i].proc;
    return NULL;
}

static void post_local(intptr_t hwnd, uint32_t msg, intptr_t w, intptr_t l) {
    if (qcount == 256) return;
    MSG *m = &queue[(qhead + qcount++) % 256];
    memset(m, 0, sizeof *m);
    m->hwnd = (void *)hwnd; m->message = msg; m->wParam = w; m->lParam = l;
    m->time = (uint32_t)now_ms();
}

static void cleanup(void) {
    char path[512];
    struct sockaddr_un a;
    for (int i = 0; i < nwindows; i++) {
        snprintf(path, sizeof path, "%s/%lx", dir(), (long)windows[i].hwnd);
        unlink(path);
    }
    if (listenfd >= 0) { socket_path(&a, getpid()); unlink(a.sun_path); }
}

void *GetModuleHandleW(const uint16_t *name) { (void)name; return &instance; }

uint16_t RegisterClassW(const WNDCLASSW *wc) {
    if (nclasses == 16 || !wc->lpfnWndProc) { errno = ENOSPC; return 0; }
    narrow(wc->lpszClassName, classes[nclasses].name, sizeof classes[0].name);
    classes[nclasses].proc = wc->lpfnWndProc;
    return (uint16_t)(++nclasses);
}

void *CreateWindowExW(uint32_t exStyle, const uint16_t *cls, const uint16_t *title, uint32_t style,
                      int x, int y, int w, int h, void *parent, void *menu, void *inst, void *param) {
    char cname[128], wname[256], path[512];
    WNDPROC proc = NULL;
    narrow(cls, cname, sizeof cname);
    narrow(title, wname, sizeof wname);
    for (int i = 0; i < nclasses; i++) if (!strcmp(classes[i].name, cname)) proc = classes[i].proc;
    if (!proc || nwindows == 64) { errno = ENOENT; return NULL; }
    if (listenfd < 0) {
        struct sockaddr_un a;
        mkdir(dir(), 0777);
        socket_path(&a, getpid());
        unlink(a.sun_path);
        listenfd = socket(AF_UNIX, SOCK_STREAM, 0);
        if (listenfd < 0 || bind(listenfd, (struct sockaddr *)&a, sizeof a) || listen(listenfd, 16)) return NULL;
        atexit(cleanup);
    }
    intptr_t hwnd = ((intptr_t)getpid() << 16) | (nwindows + 1);
    windows[nwindows].hwnd = hwnd;
    windows[nwindows++].proc = proc;
    snprintf(path, sizeof path, "%s/%lx", dir(), (long)hwnd);
    FILE *f = fopen(path, "w");
    if (!f) return NULL;
    fprintf(f, "%d\n%s\n%s\n", (int)getpid(), cname, wname);
    fclose(f);
    proc((void *)hwnd, WM_CREATE, 0, 0);
    return (void *)hwnd;
}

/* Top-level windows of every live process; a window whose process is gone is removed. */
void *FindWindowW(const uint16_t *cls, const uint16_t *title) {
    char cname[128], wname[256], path[512], line[3][256];
    intptr_t found = 0;
    narrow(cls, cname, sizeof cname);
    narrow(title, wname, sizeof wname);
    DIR *d = opendir(dir());
    if (!d) return NULL;
    for (struct dirent *e; !found && (e = readdir(d));) {
        if (e->d_name[0] == '.' || strstr(e->d_name, ".sock")) continue;
        snprintf(path, sizeof path, "%s/%s", dir(), e->d_name);
        FILE *f = fopen(path, "r");
        if (!f) continue;
        int n = 0;
        while (n < 3 && fgets(line[n], sizeof line[n], f)) { line[n][strcspn(line[n], "\n")] = 0; n++; }
        fclose(f);
        if (n < 3) continue;
        if (kill(atol(line[0]), 0) && errno == ESRCH) { unlink(path); continue; }
        if ((!cls || !strcmp(line[1], cname)) && (!title || !strcmp(line[2], wname)))
            found = (intptr_t)strtoll(e->d_name, NULL, 16);
    }
    closedir(d);
    return (void *)found;
}

static int deliver(int32_t kind, intptr_t hwnd, uint32_t msg, intptr_t w, intptr_t l, intptr_t *result) {
    PACKET p = { kind, msg, hwnd, w, l, 0, 0 };
    const COPYDATASTRUCT *cds = msg == WM_COPYDATA && kind ? (const COPYDATASTRUCT *)l : NULL;
    struct sockaddr_un a;
    if (cds) { p.dwData = cds->dwData; p.cb = cds->lpData ? cds->cbData : 0; }
    socket_path(&a, (long)(hwnd >> 16));
    int fd = socket(AF_UNIX, SOCK_STREAM, 0);
    if (fd < 0 || connect(fd, (struct sockaddr *)&a, sizeof a)) { if (fd >= 0) close(fd); return 0; }
    int ok = write(fd, &p, sizeof p) == sizeof p && (!p.cb || write(fd, cds->lpData, p.cb) == (ssize_t)p.cb);
    int64_t r = 0;
    if (ok && kind) ok = read(fd, &r, sizeof r) == sizeof r;
    close(fd);
    if (result) *result = (intptr_t)r;
    return ok;
}

int PostMessageW(void *hwnd, uint32_t msg, intptr_t w, intptr_t l) {
    if (local_proc((intptr_t)hwnd)) { post_local((intptr_t)hwnd, msg, w, l); return 1; }
    return deliver(0, (intptr_t)hwnd, msg, w, l, NULL);
}

intptr_t SendMessageW(void *hwnd, uint32_t msg, intptr_t w, intptr_t l) {
    intptr_t r = 0;
    WNDPROC proc = local_proc((intptr_t)hwnd);
    if (proc) return proc(hwnd, msg, w, l);
    deliver(1, (intptr_t)hwnd, msg, w, l, &r);
    return r;
}

/* One connection from another process: a posted message is queued, a sent one runs now. */
static void serve(int fd) {
    PACKET p;
    if (read(fd, &p, sizeof p) != sizeof p) return;
    char *data = p.cb ? calloc(1, p.cb + 1) : NULL;
    size_t got = 0;
    while (data && got < p.cb) { ssize_t n = read(fd, data + got, p.cb - got); if (n <= 0) break; got += n; }
    if (!p.kind) post_local((intptr_t)p.hwnd, p.msg, (intptr_t)p.wParam, (intptr_t)p.lParam);
    else {
        COPYDATASTRUCT cds = { (intptr_t)p.dwData, (uint32_t)got, data };
        WNDPROC proc = local_proc((intptr_t)p.hwnd);
        intptr_t l = p.msg == WM_COPYDATA ? (intptr_t)&cds : (intptr_t)p.lParam;
        int64_t r = proc ? proc((void *)(intptr_t)p.hwnd, p.msg, (intptr_t)p.wParam, l) : 0;
        if (write(fd, &r, sizeof r) != sizeof r) { /* the sender has gone */ }
    }
    free(data);
}

uintptr_t SetTimer(void *hwnd, uintptr_t id, uint32_t elapse, void *proc) {
    (void)proc;
    int i = 0;
    while (i < ntimers && !(timers[i].hwnd == (intptr_t)hwnd && timers[i].id == (intptr_t)id)) i++;
    if (i == 16) return 0;
    if (i == ntimers) ntimers++;
    timers[i].hwnd = (intptr_t)hwnd; timers[i].id = (intptr_t)id;
    timers[i].interval = elapse; timers[i].due = now_ms() + elapse;
    return id ? id : 1;
}

int GetMessageW(MSG *m, void *hwnd, uint32_t min, uint32_t max) {
    (void)hwnd; (void)min; (void)max;
    for (;;) {
        if (qcount) { *m = queue[qhead]; qhead = (qhead + 1) % 256; qcount--; return 1; }
        if (quit) { memset(m, 0, sizeof *m); m->message = WM_QUIT; return 0; }
        long now = now_ms(), wait = -1;
        for (int i = 0; i < ntimers; i++) {
            if (timers[i].due <= now) {
                timers[i].due = now + timers[i].interval;
                post_local(timers[i].hwnd, WM_TIMER, timers[i].id, 0);
                wait = 0;
            } else if (wait < 0 || timers[i].due - now < wait) wait = timers[i].due - now;
        }
        if (qcount) continue;
        if (listenfd < 0) { if (wait < 0) return -1; usleep(wait * 1000); continue; }
        struct pollfd pf = { listenfd, POLLIN, 0 };
        if (poll(&pf, 1, (int)wait) > 0) {
            int fd = accept(listenfd, NULL, NULL);
            if (fd >= 0) { serve(fd); close(fd); }
        }
    }
}

/* Key-downs of character keys also queue the WM_CHAR they type (no shift state here). */
int TranslateMessage(const MSG *m) {
    if (m->message != WM_KEYDOWN) return 0;
    intptr_t vk = m->wParam, ch = 0;
    if (vk >= 'A' && vk <= 'Z') ch = vk + 32;
    else if ((vk >= '0' && vk <= '9') || vk == ' ' || vk == 8 || vk == 9 || vk == 13 || vk == 27) ch = vk;
    if (!ch) return 0;
    post_local((intptr_t)m->hwnd, WM_CHAR, ch, m->lParam);
    return 1;
}

intptr_t DispatchMessageW(const MSG *m) {
    WNDPROC proc = local_proc((intptr_t)m->hwnd);
    return proc ? proc(m->hwnd, m->message, m->wParam, m->lParam) : 0;
}

intptr_t DefWindowProcW(void *hwnd, uint32_t msg, intptr_t w, intptr_t l) {
    (void)hwnd; (void)msg; (void)w; (void)l;
    return 0;
}

void PostQuitMessage(int code) { (void)code; quit = 1; }

/* UTF-16 to UTF-8. */
static void utf8(const uint16_t *w, char *out, size_t size) {
    size_t n = 0;
    for (; w && *w && n + 4 < size; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = (char)(0xC0 | c >> 6); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { out[n++] = (char)(0xE0 | c >> 12); out[n++] = (char)(0x80 | (c >> 6 & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else { out[n++] = (char)(0xF0 | c >> 18); out[n++] = (char)(0x80 | (c >> 12 & 0x3F)); out[n++] = (char)(0x80 | (c >> 6 & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    out[n] = 0;
}

/* kernel32: sets key=value in [section] of an ini file, in place of the key's first line there,
 * else at the end of the section, else in a new section at the end of the file. */
int WritePrivateProfileStringW(const uint16_t *section, const uint16_t *key, const uint16_t *value, const uint16_t *file) {
    char sec[256], k[256], v[4096], path[4096];
    if (!section || !key || !value || !file) { errno = EINVAL; return 0; }
    utf8(section, sec, sizeof sec); utf8(key, k, sizeof k); utf8(value, v, sizeof v); utf8(file, path, sizeof path);
    size_t klen = strlen(k), slen = strlen(sec), len = 0;
    char *text = NULL;
    FILE *f = fopen(path, "rb");
    if (f) {
        fseek(f, 0, SEEK_END); len = (size_t)ftell(f); rewind(f);
        text = malloc(len + 1);
        len = fread(text, 1, len, f); fclose(f);
    } else text = malloc(1);
    text[len] = 0;
    char *out = malloc(len + strlen(v) + slen + klen + 16);
    size_t n = 0;
    int inside = 0, done = 0;
    for (char *line = text; *line; ) {
        char *end = strchr(line, '\n');
        size_t ll = end ? (size_t)(end - line + 1) : strlen(line);
        char *t = line;
        while (*t == ' ' || *t == '\t') t++;
        if (*t == '[') {
            if (inside && !done) { n += sprintf(out + n, "%s=%s\r\n", k, v); done = 1; }
            inside = !strncasecmp(t + 1, sec, slen) && t[1 + slen] == ']';
        } else if (inside && !done && !strncasecmp(t, k, klen) && t[klen] == '=') {
            n += sprintf(out + n, "%s=%s\r\n", k, v); done = 1;
            line += ll;
            continue;
        }
        memcpy(out + n, line, ll); n += ll;
        line += ll;
    }
    if (!done) {
        if (n && out[n - 1] != '\n') n += sprintf(out + n, "\r\n");
        if (!inside) n += sprintf(out + n, "[%s]\r\n", sec);
        n += sprintf(out + n, "%s=%s\r\n", k, v);
    }
    f = fopen(path, "wb");
    int ok = f && fwrite(out, 1, n, f) == n;
    if (f && fclose(f)) ok = 0;
    free(text); free(out);
    return ok;
}
