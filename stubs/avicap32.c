/* Stand-in for Windows' avicap32.dll capture window and User32.dll's SendMessageA and
   DestroyWindow, with a stand-in camera, under Mono on Linux. A capture window is an X11 child
   window of the host control; the stand-in camera makes 320x240, 24-bit frames, each computed from
   its frame number. The stub opens a Display of its own and guards every Xlib call on it, and all
   state, with one mutex. */
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define W 320
#define H 240
#define IMG (W * 3 * H) /* each row is 960 bytes, already a multiple of 4 */
#define BMP (14 + 40 + IMG)
#define CHUNK (8 + IMG) /* a '00db' chunk of the AVI's movi list */
#define FRAME_US 66667 /* 15 frames a second, the driver's default rate */
#define WS_VISIBLE 0x10000000
enum { SET_CALLBACK_ERROR = 1026, SET_CALLBACK_STATUS = 1027, SET_CALLBACK_VIDEOSTREAM = 1030,
       DRIVER_CONNECT = 1034, DRIVER_DISCONNECT = 1035, FILE_SET_CAPTURE_FILEA = 1044, SAVEDIB = 1049,
       EDIT_COPY = 1054, SET_PREVIEW = 1074, SET_PREVIEWRATE = 1076, SET_SCALE = 1077,
       GRAB_FRAME = 1084, SEQUENCE = 1086, STOP = 1092 };

typedef struct Cap {
    Window win;
    GC gc;
    int w, h, connected, run, preview, scale, rate;
    unsigned n;               /* frames taken so far */
    unsigned char frame[IMG]; /* the newest frame: DIB bits, BGR, bottom-up */
    unsigned char *copy;      /* the frame as BMP bytes while it is on the CLIPBOARD selection */
    char capture_file[4096];
    FILE *avi;                /* open while recording */
    uint32_t recorded;
    long long next_record;
    pthread_t worker;
    struct Cap *next;
} Cap;

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static Cap *caps;
static Atom CLIPBOARD, TARGETS, IMAGE_BMP;

static Cap *find(Window win) {
    Cap *c = caps;
    while (c && c->win != win) c = c->next;
    return c;
}

static long long now_us(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000000LL + t.tv_nsec / 1000;
}

/* The stand-in camera: a pattern that moves a step each frame. */
static void take(Cap *c) {
    unsigned k = c->n++;
    for (int y = 0; y < H; y++) {
        unsigned char *p = c->frame + (H - 1 - y) * W * 3;
        for (int x = 0; x < W; x++, p += 3) {
            p[0] = (x ^ y) + k;
            p[1] = y + 2 * k;
            p[2] = x + 4 * k;
        }
    }
}

static void put32(unsigned char *b, int at, uint32_t v) { memcpy(b + at, &v, 4); }

/* The BITMAPINFOHEADER of a frame. */
static void put_info(unsigned char *b) {
    memset(b, 0, 40);
    put32(b, 0, 40);
    put32(b, 4, W);
    put32(b, 8, H);
    put32(b, 12, 1 | 24 << 16); /* one plane, 24 bits */
    put32(b, 20, IMG);
}

/* The newest frame, taking one if none has been taken, as a BMP file's bytes. */
static void put_bmp(Cap *c, unsigned char *b) {
    if (!c->n) take(c);
    memset(b, 0, 14);
    memcpy(b, "BM", 2);
    put32(b, 2, BMP);
    put32(b, 10, 14 + 40);
    put_info(b + 14);
    memcpy(b + 14 + 40, c->frame, IMG);
}

static int save_dib(Cap *c, const char *path) {
    FILE *f = fopen(path, "wb");
    if (!f) return 0;
    unsigned char *b = malloc(BMP);
    put_bmp(c, b);
    int ok = fwrite(b, BMP, 1, f) == 1;
    ok = !fclose(f) && ok;
    if (!ok) remove(path);
    free(b);
    return ok;
}

/* Answers a request for the CLIPBOARD selection at once; a target it has no copy for gets None. */
static void answer(Cap *c, XSelectionRequestEvent *q) {
    XSelectionEvent a = {SelectionNotify, 0, True, dpy, q->requestor, q->selection, q->target, None, q->time};
    if (c && c->copy && q->target == TARGETS) {
        Atom targets[] = {TARGETS, IMAGE_BMP, XA_BITMAP};
        XChangeProperty(dpy, q->requestor, q->property, XA_ATOM, 32, PropModeReplace, (unsigned char *)targets, 3);
        a.property = q->property;
    } else if (c && c->copy && (q->target == IMAGE_BMP || q->target == XA_BITMAP)) {
        XChangeProperty(dpy, q->requestor, q->property, q->target, 8, PropModeReplace, c->copy, BMP);
        a.property = q->property;
    }
    XSendEvent(dpy, q->requestor, False, 0, (XEvent *)&a);
    XFlush(dpy);
}

static void drop_copy(Cap *c) {
    free(c->copy);
    c->copy = NULL;
}

/* The AVI's headers up to the movi list's data, for `frames` frames. */
static void put_avi_headers(unsigned char *b, uint32_t frames) {
    uint32_t movi = 4 + frames * CHUNK;
    memset(b, 0, 224);
    memcpy(b, "RIFF", 4);
    put32(b, 4, 220 + movi + 16 * frames);
    memcpy(b + 8, "AVI LIST", 8);
    put32(b, 16, 192);
    memcpy(b + 20, "hdrlavih", 8);
    put32(b, 28, 56);
    put32(b, 32, FRAME_US);
    put32(b, 36, IMG * 15);
    put32(b, 44, 0x10); /* AVIF_HASINDEX */
    put32(b, 48, frames);
    put32(b, 56, 1); /* streams */
    put32(b, 60, IMG);
    put32(b, 64, W);
    put32(b, 68, H);
    memcpy(b + 88, "LIST", 4);
    put32(b, 92, 116);
    memcpy(b + 96, "strlstrh", 8);
    put32(b, 104, 56);
    memcpy(b + 108, "vidsDIB ", 8);
    put32(b, 128, 1);  /* scale */
    put32(b, 132, 15); /* rate: frames a second is rate / scale */
    put32(b, 140, frames);
    put32(b, 144, IMG);
    put32(b, 148, -1); /* default quality */
    put32(b, 152, IMG);
    put32(b, 160, W | H << 16); /* rcFrame's right and bottom */
    memcpy(b + 164, "strf", 4);
    put32(b, 168, 40);
    put_info(b + 172);
    memcpy(b + 212, "LIST", 4);
    put32(b, 216, movi);
    memcpy(b + 220, "movi", 4);
}

static int start_record(Cap *c) {
    unsigned char b[224];
    if (!c->connected || c->avi || !c->capture_file[0] || !(c->avi = fopen(c->capture_file, "wb"))) return 0;
    put_avi_headers(b, 0);
    fwrite(b, sizeof b, 1, c->avi);
    c->recorded = 0;
    c->next_record = now_us();
    return 1;
}

static void record_frame(Cap *c) {
    unsigned char b[8];
    take(c);
    memcpy(b, "00db", 4);
    put32(b, 4, IMG);
    fwrite(b, 8, 1, c->avi);
    fwrite(c->frame, IMG, 1, c->avi);
    c->recorded++;
    c->next_record += FRAME_US;
}

/* Writes idx1 and the sizes and frame counts that only the end of the recording knows. */
static int stop_record(Cap *c) {
    unsigned char b[224];
    if (!c->avi) return 0;
    memcpy(b, "idx1", 4);
    put32(b, 4, 16 * c->recorded);
    fwrite(b, 8, 1, c->avi);
    for (uint32_t i = 0; i < c->recorded; i++) {
        memcpy(b, "00db", 4);
        put32(b, 4, 0x10); /* AVIIF_KEYFRAME */
        put32(b, 8, 4 + i * CHUNK);
        put32(b, 12, IMG);
        fwrite(b, 16, 1, c->avi);
    }
    put_avi_headers(b, c->recorded);
    fseek(c->avi, 0, SEEK_SET);
    fwrite(b, sizeof b, 1, c->avi);
    fclose(c->avi);
    c->avi = NULL;
    return 1;
}

static void paint(Cap *c) {
    int dw = c->scale ? c->w : W, dh = c->scale ? c->h : H;
    uint32_t *px = malloc((size_t)dw * dh * 4);
    for (int y = 0; y < dh; y++)
        for (int x = 0; x < dw; x++) {
            unsigned char *p = c->frame + ((H - 1 - y * H / dh) * W + x * W / dw) * 3;
            px[y * dw + x] = p[2] << 16 | p[1] << 8 | p[0];
        }
    XImage *im = XCreateImage(dpy, DefaultVisual(dpy, DefaultScreen(dpy)), DefaultDepth(dpy, DefaultScreen(dpy)),
                              ZPixmap, 0, (char *)px, dw, dh, 32, 0);
    XPutImage(dpy, c->win, c->gc, im, 0, 0, 0, 0, dw, dh);
    XDestroyImage(im);
    XFlush(dpy);
}

static void *work(void *arg) {
    Cap *c = arg;
    struct pollfd fd = {ConnectionNumber(dpy), POLLIN, 0};
    long long next_preview = 0;
    pthread_mutex_lock(&mu);
    while (c->run) {
        XEvent e;
        while (XPending(dpy)) { /* events for any of the stub's windows, whichever worker reads them */
            XNextEvent(dpy, &e);
            Cap *owner = find(e.xany.window);
            if (e.type == SelectionRequest) answer(owner, &e.xselectionrequest);
            if (e.type == SelectionClear && owner) drop_copy(owner);
        }
        long long t = now_us();
        if (c->preview && t >= next_preview) {
            take(c);
            paint(c);
            next_preview = t + c->rate * 1000LL;
        }
        if (c->avi && t >= c->next_record) record_frame(c);
        pthread_mutex_unlock(&mu);
        poll(&fd, 1, 10);
        pthread_mutex_lock(&mu);
    }
    pthread_mutex_unlock(&mu);
    return NULL;
}

void *capCreateCaptureWindowA(const char *name, int style, int x, int y, int w, int h, void *parent, int id) {
    Cap *c = NULL;
    pthread_mutex_lock(&mu);
    if (!dpy && (dpy = XOpenDisplay(NULL))) {
        CLIPBOARD = XInternAtom(dpy, "CLIPBOARD", False);
        TARGETS = XInternAtom(dpy, "TARGETS", False);
        IMAGE_BMP = XInternAtom(dpy, "image/bmp", False);
    }
    if (parent && dpy) {
        c = calloc(1, sizeof *c);
        c->w = w;
        c->h = h;
        c->win = XCreateSimpleWindow(dpy, (Window)parent, x, y, w, h, 0, 0, 0);
        c->gc = XCreateGC(dpy, c->win, 0, NULL);
        if (style & WS_VISIBLE) XMapWindow(dpy, c->win);
        XSync(dpy, False);
        c->next = caps;
        caps = c;
    }
    pthread_mutex_unlock(&mu);
    return c ? (void *)c->win : NULL;
}

static int handle(Cap *c, int msg, int wp, intptr_t lp) {
    switch (msg) {
    case DRIVER_CONNECT:
        if (wp != 0) return 0;
        if (!c->connected) {
            c->connected = c->run = 1;
            pthread_create(&c->worker, NULL, work, c);
        }
        return 1;
    case DRIVER_DISCONNECT:
        if (!c->connected) return 0;
        c->connected = c->run = c->preview = 0;
        stop_record(c);
        drop_copy(c);
        if (XGetSelectionOwner(dpy, CLIPBOARD) == c->win) XSetSelectionOwner(dpy, CLIPBOARD, None, CurrentTime);
        XFlush(dpy);
        return 1;
    case SAVEDIB: return c->connected && save_dib(c, (const char *)lp);
    case GRAB_FRAME:
        if (!c->connected) return 0;
        take(c);
        c->preview = 0; /* as the real driver does */
        return 1;
    case EDIT_COPY:
        if (!c->connected) return 0;
        if (!c->copy) c->copy = malloc(BMP);
        put_bmp(c, c->copy);
        XSetSelectionOwner(dpy, CLIPBOARD, c->win, CurrentTime);
        XFlush(dpy);
        return 1;
    case FILE_SET_CAPTURE_FILEA:
        snprintf(c->capture_file, sizeof c->capture_file, "%s", (const char *)lp);
        return 1;
    case SEQUENCE: return start_record(c);
    case STOP: return stop_record(c);
    case SET_PREVIEW: c->preview = wp; return 1;
    case SET_PREVIEWRATE: c->rate = wp; return 1;
    case SET_SCALE: c->scale = wp; return 1;
    case SET_CALLBACK_ERROR:
    case SET_CALLBACK_STATUS:
    case SET_CALLBACK_VIDEOSTREAM: return lp == 0; /* a zero lParam registers no callback */
    }
    return 0; /* SET_OVERLAY: the stand-in camera has no overlay hardware */
}

int SendMessageA(void *hwnd, int msg, int wp, intptr_t lp) {
    pthread_mutex_lock(&mu);
    Cap *c = find((Window)hwnd);
    int r = c ? handle(c, msg, wp, lp) : 0;
    pthread_mutex_unlock(&mu);
    if (r && msg == DRIVER_DISCONNECT) pthread_join(c->worker, NULL);
    return r;
}

/* Destroying a capture window disconnects its driver first. */
int DestroyWindow(void *hwnd) {
    SendMessageA(hwnd, DRIVER_DISCONNECT, 0, 0);
    pthread_mutex_lock(&mu);
    Cap **p = &caps, *c;
    while (*p && (*p)->win != (Window)hwnd) p = &(*p)->next;
    if ((c = *p)) {
        *p = c->next;
        XFreeGC(dpy, c->gc);
        XDestroyWindow(dpy, c->win);
        XFlush(dpy);
        free(c);
    }
    pthread_mutex_unlock(&mu);
    return c != NULL;
}
