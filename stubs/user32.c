/* Stand-in for user32's GetAsyncKeyState (declared in Mario.vb as GetKeyState): the keyboard is a
   device, so this answers from the X server's keyboard on $DISPLAY. Built as libuser32.so. */
#include <X11/Xlib.h>
#include <X11/keysym.h>

static Display *display;

static KeySym keysym_of(int vk)
{
    switch (vk) {
    case 8: return XK_BackSpace;
    case 9: return XK_Tab;
    case 13: return XK_Return;
    case 16: return XK_Shift_L;
    case 17: return XK_Control_L;
    case 18: return XK_Alt_L;
    case 27: return XK_Escape;
    case 32: return XK_space;
    case 37: return XK_Left;
    case 38: return XK_Up;
    case 39: return XK_Right;
    case 40: return XK_Down;
    }
    if ((vk >= '0' && vk <= '9') || (vk >= 'A' && vk <= 'Z'))
        return vk; /* the keysyms of digits and letters are their ASCII codes */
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
