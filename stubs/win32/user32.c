/* Stand-in for Windows' user32.dll, for running Easy Screen Recorder under Mono on X11.
 * Holds the three members the program calls: RegisterHotKey / UnregisterHotKey grab the key on
 * the X root window and post WM_HOTKEY to the registering window (through the ClientMessage that
 * Mono's X11 driver turns into a window message); DestroyIcon frees the image that Mono's
 * Bitmap.GetHicon hands out (a libgdiplus image).
 * Built beside the exe as user32.dll: gcc -shared -fPIC -o user32.dll user32.c -lX11 -lpthread -ldl */
#include <X11/Xlib.h>
#include <X11/XKBlib.h>
#include <X11/keysym.h>
#include <dlfcn.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>

#define WM_HOTKEY 0x312
#define MOD_ALT 0x1
#define MOD_CONTROL 0x2
#define MOD_SHIFT 0x4
#define MOD_WIN 0x8
#define MOD_NOREPEAT 0x4000

struct hotkey {
    Window hwnd;
    int id;
    KeyCode code;
    unsigned int mask;
    unsigned int vk_mods;
    int no_repeat;
    int down;
    struct hotkey *next;
};

static Display *display;
static Atom post_message_atom;
static struct hotkey *hotkeys;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int grab_failed;

/* NumLock and CapsLock must not stop a hotkey, so each grab is made with and without them. */
static const unsigned int lock_masks[] = { 0, LockMask, Mod2Mask, LockMask | Mod2Mask };

static int on_grab_error(Display *d, XErrorEvent *e)
{
    (void)d;
    if (e->error_code == BadAccess)
        grab_failed = 1;
    return 0;
}

static void set_grab(struct hotkey *k, int grab)
{
    Window root = DefaultRootWindow(display);
    for (unsigned i = 0; i < sizeof lock_masks / sizeof lock_masks[0]; i++) {
        if (grab)
            XGrabKey(display, k->code, k->mask | lock_masks[i], root, False, GrabModeAsync, GrabModeAsync);
        else
            XUngrabKey(display, k->code, k->mask | lock_masks[i], root);
    }
}

static void post_hotkey(struct hotkey *k)
{
    XEvent ev = { 0 };
    ev.xclient.type = ClientMessage;
    ev.xclient.window = k->hwnd;
    ev.xclient.message_type = post_message_atom;
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = (long)k->hwnd;
    ev.xclient.data.l[1] = WM_HOTKEY;
    ev.xclient.data.l[2] = k->id;
    ev.xclient.data.l[3] = (long)k->vk_mods;
    XSendEvent(display, k->hwnd, False, NoEventMask, &ev);
    XFlush(display);
}

static void *event_loop(void *unused)
{
    (void)unused;
    struct pollfd pfd = { ConnectionNumber(display), POLLIN, 0 };
    for (;;) {
        poll(&pfd, 1, 100);
        pthread_mutex_lock(&lock);
        while (XPending(display)) {
            XEvent ev;
            XNextEvent(display, &ev);
            if (ev.type != KeyPress && ev.type != KeyRelease)
                continue;
            unsigned int state = ev.xkey.state & (ShiftMask | ControlMask | Mod1Mask | Mod4Mask);
            for (struct hotkey *k = hotkeys; k; k = k->next) {
                if (k->code != ev.xkey.keycode)
                    continue;
                if (ev.type == KeyRelease)
                    k->down = 0;
                else if (k->mask == state && !(k->no_repeat && k->down)) {
                    k->down = 1;
                    post_hotkey(k);
                }
            }
        }
        pthread_mutex_unlock(&lock);
    }
    return NULL;
}

static int ensure_display(void)
{
    if (display)
        return 1;
    display = XOpenDisplay(NULL);
    if (!display)
        return 0;
    post_message_atom = XInternAtom(display, "_SWF_PostMessageAtom", False);
    /* Key repeat then sends presses only, so NoRepeat can tell a held key from a new press. */
    XkbSetDetectableAutoRepeat(display, True, NULL);
    pthread_t thread;
    pthread_create(&thread, NULL, event_loop, NULL);
    pthread_detach(thread);
    return 1;
}

int RegisterHotKey(void *hwnd, int id, unsigned int modifiers, unsigned int vk)
{
    pthread_mutex_lock(&lock);
    if (!ensure_display()) {
        pthread_mutex_unlock(&lock);
        return 0;
    }

    /* Keys.A..Keys.Z are the upper-case letters; X names the keys by their lower-case keysyms. */
    KeySym sym = (vk >= 'A' && vk <= 'Z') ? vk + ('a' - 'A') : vk;
    struct hotkey *k = calloc(1, sizeof *k);
    k->hwnd = (Window)(uintptr_t)hwnd;
    k->id = id;
    k->code = XKeysymToKeycode(display, sym);
    k->mask = ((modifiers & MOD_ALT) ? Mod1Mask : 0) | ((modifiers & MOD_CONTROL) ? ControlMask : 0) |
              ((modifiers & MOD_SHIFT) ? ShiftMask : 0) | ((modifiers & MOD_WIN) ? Mod4Mask : 0);
    k->vk_mods = (vk << 16) | (modifiers & 0xF);
    k->no_repeat = (modifiers & MOD_NOREPEAT) != 0;

    /* A key that another client holds is refused with BadAccess, as Windows refuses it. */
    XSync(display, False);
    grab_failed = 0;
    XErrorHandler previous = XSetErrorHandler(on_grab_error);
    set_grab(k, 1);
    XSync(display, False);
    XSetErrorHandler(previous);

    int ok = k->code != 0 && !grab_failed;
    if (ok) {
        k->next = hotkeys;
        hotkeys = k;
    } else {
        if (k->code) {
            set_grab(k, 0);
            XSync(display, False);
        }
        free(k);
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

int UnregisterHotKey(void *hwnd, int id)
{
    int found = 0;
    pthread_mutex_lock(&lock);
    for (struct hotkey **p = &hotkeys; *p; p = &(*p)->next) {
        struct hotkey *k = *p;
        if (k->hwnd == (Window)(uintptr_t)hwnd && k->id == id) {
            set_grab(k, 0);
            XFlush(display);
            *p = k->next;
            free(k);
            found = 1;
            break;
        }
    }
    pthread_mutex_unlock(&lock);
    return found;
}

int DestroyIcon(void *icon)
{
    static int (*dispose_image)(void *);
    if (!dispose_image) {
        void *gdiplus = dlopen("libgdiplus.so.0", RTLD_LAZY);
        dispose_image = gdiplus ? (int (*)(void *))dlsym(gdiplus, "GdipDisposeImage") : NULL;
    }
    return icon && dispose_image && dispose_image(icon) == 0;
}
