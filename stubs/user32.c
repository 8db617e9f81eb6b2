/*
 * Stand-in for Windows' user32.dll, built as libuser32.so and placed beside ValvoNia.exe so that
 * Mono finds it for `Lib "user32"` (cSendMessage).
 *
 * FindWindow looks the title (and the class, where one is given) up among the windows of the X
 * display that DISPLAY names, and returns that window's id; 0 when there is none or no display.
 *
 * SendMessage is a plain stand-in for Windows itself: WM_COPYDATA cannot cross processes under
 * X11, so it delivers nothing and returns 0.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdint.h>
#include <string.h>

static int IgnoreXError(Display *pDisplay, XErrorEvent *pEvent)
{
    (void)pDisplay;
    (void)pEvent;
    return 0;
}

static int WindowMatches(Display *pDisplay, Window hWnd, const char *szClass, const char *szTitle)
{
    char *szName = NULL;
    int bMatch = 0;

    if (XFetchName(pDisplay, hWnd, &szName) && szName != NULL) {
        bMatch = (szTitle == NULL || strcmp(szName, szTitle) == 0);
        XFree(szName);
    } else if (szTitle != NULL) {
        return 0;
    }
    if (bMatch && szClass != NULL && szClass[0] != '\0') {
        XClassHint objHint;
        bMatch = 0;
        if (XGetClassHint(pDisplay, hWnd, &objHint)) {
            bMatch = (objHint.res_class != NULL && strcmp(objHint.res_class, szClass) == 0);
            if (objHint.res_name) XFree(objHint.res_name);
            if (objHint.res_class) XFree(objHint.res_class);
        }
    }
    return bMatch;
}

static Window FindIn(Display *pDisplay, Window hParent, const char *szClass, const char *szTitle)
{
    Window hRoot, hParentOut, *arrChildren = NULL, hFound = 0;
    unsigned int iCount = 0, n;

    if (!XQueryTree(pDisplay, hParent, &hRoot, &hParentOut, &arrChildren, &iCount)) return 0;
    for (n = 0; n < iCount && hFound == 0; n++) {
        if (WindowMatches(pDisplay, arrChildren[n], szClass, szTitle)) hFound = arrChildren[n];
        else hFound = FindIn(pDisplay, arrChildren[n], szClass, szTitle);
    }
    if (arrChildren) XFree(arrChildren);
    return hFound;
}

intptr_t FindWindow(const char *szClass, const char *szTitle)
{
    Display *pDisplay = XOpenDisplay(NULL);
    Window hFound;

    if (pDisplay == NULL) return 0;
    XSetErrorHandler(IgnoreXError);
    hFound = FindIn(pDisplay, DefaultRootWindow(pDisplay), szClass, szTitle);
    XCloseDisplay(pDisplay);
    return (intptr_t)hFound;
}

int SendMessage(intptr_t hWnd, int iMsg, int wParam, void *lParam)
{
    (void)hWnd;
    (void)iMsg;
    (void)wParam;
    (void)lParam;
    return 0;
}
