/* Stand-in for the Windows user32 calls of dzHWdesktop's WindowManager, over Xlib: a window
   handle is an X window id on $DISPLAY (a top-level window of the program is a child of the root
   window), its text is WM_NAME and its class WM_CLASS, or the X window class where it has none. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/Xatom.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static Display *dpy;
static int failed;

static int ignore(Display *d, XErrorEvent *e) { failed = 1; return 0; }

static Display *display(void)
{
	if (!dpy) {
		dpy = XOpenDisplay(NULL);
		XSetErrorHandler(ignore);
	}
	failed = 0;
	return dpy;
}

static int attributes(Window w, XWindowAttributes *a)
{
	return w && display() && XGetWindowAttributes(dpy, w, a) && !failed;
}

static void class_of(Window w, char *buf, int max)
{
	XClassHint hint;
	XWindowAttributes a;
	buf[0] = 0;
	if (XGetClassHint(dpy, w, &hint)) {
		snprintf(buf, max, "%s", hint.res_class);
		XFree(hint.res_name);
		XFree(hint.res_class);
	} else if (attributes(w, &a))
		snprintf(buf, max, "%s", a.class == InputOnly ? "InputOnly" : "InputOutput");
}

static void text_of(Window w, char *buf, int max)
{
	char *name = NULL;
	buf[0] = 0;
	if (XFetchName(dpy, w, &name) && name) {
		snprintf(buf, max, "%s", name);
		XFree(name);
	}
}

/* The children of w, topmost first. */
static int children(Window w, Window *list, int max)
{
	Window root, parent, *kids;
	unsigned int n, i;
	if (!XQueryTree(dpy, w, &root, &parent, &kids, &n)) return 0;
	for (i = 0; i < n && i < (unsigned)max; i++) list[i] = kids[n - 1 - i];
	if (kids) XFree(kids);
	return i;
}

static Window find(Window w, const char *cls, const char *title)
{
	Window list[1024], found;
	char buf[1024];
	int n = children(w, list, 1024), i;
	for (i = 0; i < n; i++) {
		XTextProperty p;
		if (XGetWMName(dpy, list[i], &p)) {
			XFree(p.value);
			text_of(list[i], buf, sizeof buf);
			if (title && strcmp(buf, title)) continue;
			class_of(list[i], buf, sizeof buf);
			if (cls && strcasecmp(buf, cls)) continue;
			return list[i];
		}
		if ((found = find(list[i], cls, title))) return found;
	}
	return 0;
}

unsigned long FindWindowA(const char *cls, const char *title)
{
	return display() ? find(DefaultRootWindow(dpy), cls, title) : 0;
}

int GetWindowTextA(unsigned long w, char *buf, int max)
{
	XWindowAttributes a;
	if (max <= 0) return 0;
	buf[0] = 0;
	if (!attributes(w, &a)) return 0;
	text_of(w, buf, max);
	return strlen(buf);
}

int SetWindowTextA(unsigned long w, const char *text)
{
	XWindowAttributes a;
	if (!attributes(w, &a)) return 0;
	XStoreName(dpy, w, text);
	XChangeProperty(dpy, w, XInternAtom(dpy, "_NET_WM_NAME", False), XInternAtom(dpy, "UTF8_STRING", False), 8, PropModeReplace, (const unsigned char *)text, strlen(text));
	XSync(dpy, False);
	return 1;
}

int GetClassNameA(unsigned long w, char *buf, int max)
{
	XWindowAttributes a;
	if (max <= 0) return 0;
	buf[0] = 0;
	if (!attributes(w, &a)) return 0;
	class_of(w, buf, max);
	return strlen(buf);
}

/* 0 first, 1 last, 2 next, 3 previous sibling in the Z order (topmost first), 4 owner, 5 topmost child. */
int GetWindow(unsigned long w, int cmd)
{
	Window list[1024], root, parent, *kids, owner;
	unsigned int n;
	int count, i;
	XWindowAttributes a;
	if (!attributes(w, &a)) return 0;
	if (cmd == 5) return children(w, list, 1024) ? (int)list[0] : 0;
	if (cmd == 4) return XGetTransientForHint(dpy, w, &owner) ? (int)owner : 0;
	if (!XQueryTree(dpy, w, &root, &parent, &kids, &n)) return 0;
	if (kids) XFree(kids);
	count = children(parent, list, 1024);
	for (i = 0; i < count && list[i] != w; i++) ;
	switch (cmd) {
	case 0: return count ? (int)list[0] : 0;
	case 1: return count ? (int)list[count - 1] : 0;
	case 2: return i + 1 < count ? (int)list[i + 1] : 0;
	case 3: return i > 0 && i < count ? (int)list[i - 1] : 0;
	}
	return 0;
}

typedef struct { int left, top, right, bottom; } RECT;

int GetWindowRect(unsigned long w, RECT *r)
{
	XWindowAttributes a;
	Window child;
	int x, y;
	if (!attributes(w, &a)) return 0;
	XTranslateCoordinates(dpy, w, a.root, 0, 0, &x, &y, &child);
	r->left = x;
	r->top = y;
	r->right = x + a.width;
	r->bottom = y + a.height;
	return 1;
}

/* 0 for a top-level window, whose parent is the root. */
unsigned long GetParent(unsigned long w)
{
	Window root, parent, *kids;
	unsigned int n;
	XWindowAttributes a;
	if (!attributes(w, &a) || !XQueryTree(dpy, w, &root, &parent, &kids, &n)) return 0;
	if (kids) XFree(kids);
	return parent == root ? 0 : parent;
}

unsigned long SetParent(unsigned long child, unsigned long parent)
{
	unsigned long old = GetParent(child);
	if (failed) return 0;
	XReparentWindow(dpy, child, parent ? parent : DefaultRootWindow(dpy), 0, 0);
	XSync(dpy, False);
	return old;
}

int IsWindow(unsigned long w)
{
	XWindowAttributes a;
	return attributes(w, &a);
}

int IsWindowVisible(unsigned long w)
{
	XWindowAttributes a;
	return attributes(w, &a) && a.map_state == IsViewable;
}

/* SW_HIDE (0) unmaps, anything else maps; gives whether it was visible. */
int ShowWindow(unsigned long w, int show)
{
	int was = IsWindowVisible(w);
	if (failed) return 0;
	if (show) XMapWindow(dpy, w); else XUnmapWindow(dpy, w);
	XSync(dpy, False);
	return was;
}

/* WM_CLOSE goes to the window as the window manager's WM_DELETE_WINDOW; other messages are not delivered. */
int PostMessageA(unsigned long w, int msg, int wparam, int lparam)
{
	XEvent e;
	XWindowAttributes a;
	if (msg != 0x10 || !attributes(w, &a)) return 0;
	memset(&e, 0, sizeof e);
	e.xclient.type = ClientMessage;
	e.xclient.window = w;
	e.xclient.message_type = XInternAtom(dpy, "WM_PROTOCOLS", False);
	e.xclient.format = 32;
	e.xclient.data.l[0] = XInternAtom(dpy, "WM_DELETE_WINDOW", False);
	e.xclient.data.l[1] = CurrentTime;
	XSendEvent(dpy, w, False, NoEventMask, &e);
	XSync(dpy, False);
	return !failed;
}

int SetForegroundWindow(unsigned long w)
{
	XWindowAttributes a;
	if (!attributes(w, &a)) return 0;
	XRaiseWindow(dpy, w);
	if (a.map_state == IsViewable) XSetInputFocus(dpy, w, RevertToParent, CurrentTime);
	XSync(dpy, False);
	return !failed;
}

/* The top-level window that holds the input focus. */
unsigned long GetActiveWindow(void)
{
	Window w, root, parent, *kids;
	unsigned int n;
	int revert;
	if (!display()) return 0;
	XGetInputFocus(dpy, &w, &revert);
	if (w == None || w == PointerRoot) return 0;
	while (XQueryTree(dpy, w, &root, &parent, &kids, &n)) {
		if (kids) XFree(kids);
		if (parent == root || parent == 0) return w;
		w = parent;
	}
	return 0;
}

/* The values of SetWindowLongA are kept on the window, one property per index. */
static Atom long_atom(int index)
{
	char name[32];
	snprintf(name, sizeof name, "_WIN32_LONG_%d", index);
	return XInternAtom(dpy, name, False);
}

int GetWindowLongA(unsigned long w, int index)
{
	XWindowAttributes a;
	Atom type;
	int format, value = 0;
	unsigned long n, after;
	unsigned char *data = NULL;
	if (!attributes(w, &a)) return 0;
	if (XGetWindowProperty(dpy, w, long_atom(index), 0, 1, False, XA_CARDINAL, &type, &format, &n, &after, &data) == Success && data) {
		if (n) value = (int)*(long *)data;
		XFree(data);
	}
	return value;
}

int SetWindowLongA(unsigned long w, int index, int value)
{
	int old = GetWindowLongA(w, index);
	long v = value;
	if (failed) return 0;
	XChangeProperty(dpy, w, long_atom(index), XA_CARDINAL, 32, PropModeReplace, (unsigned char *)&v, 1);
	XSync(dpy, False);
	return old;
}

/* after: 0 top, 1 bottom; flags: 1 no size, 2 no move, 4 no Z order. */
int SetWindowPos(unsigned long w, int after, int x, int y, int cx, int cy, int flags)
{
	XWindowAttributes a;
	if (!attributes(w, &a)) return 0;
	if (!(flags & 2)) XMoveWindow(dpy, w, x, y);
	if (!(flags & 1) && cx > 0 && cy > 0) XResizeWindow(dpy, w, cx, cy);
	if (!(flags & 4)) {
		if (after == 1) XLowerWindow(dpy, w); else XRaiseWindow(dpy, w);
	}
	XSync(dpy, False);
	return !failed;
}

int MessageBeep(int type)
{
	if (!display()) return 0;
	XBell(dpy, 0);
	XFlush(dpy);
	return 1;
}

/* X can't tell which window grabbed the pointer: no window has the capture. */
unsigned long GetCapture(void)
{
	return 0;
}
