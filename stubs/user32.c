/* Stand-in for user32's GetAsyncKeyState (declared in Mario.vb as GetKeyState): the keyboard is a
   device, so this answers from the X server's keyboard on $DISPLAY. Built as libuser32.so. */
#include <X11/Xlib.h>
#include <X11/keysym.h>

static Display *display;

static KeySym keysym_of(int vk)
{
    switch (vk) {
    case 13: return XK_Return;
    case 27: return XK_Escape;
    case 37: return XK_Left;
    case 38: return XK_Up;
    case 39: return XK_Right;
    case 40: return XK_Down;
    }
    return NoSymbol;
}

/* The high bit is set (a negative Short) while the key is down, else 0. */
short GetAsyncKeyState(int vk)
{
    char keys[32];
    KeySym sym = keysym_of(vk);
    KeyCode code;

    if (!display)
        display = XOpenDisplay(NULL);
    if (!display || sym == NoSymbol)
        return 0;
    code = XKeysymToKeycode(display, sym);
    if (!code)
        return 0;
    XQueryKeymap(display, keys);
    return (keys[code / 8] & (1 << (code % 8))) ? (short)0x8000 : 0;
}
