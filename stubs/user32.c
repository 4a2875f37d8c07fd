/* Stand-in for the Windows User32 library, built as User32, user32 and user32.dll.
 * GetAsyncKeyState reads the real key state of the X display; SendMessageA with WM_PASTE pastes
 * the clipboard into the text box of the handle, through the Mono runtime that runs the window;
 * SetWindowPos activates the form of the handle unless its flags hold SWP_NOACTIVATE, and reports.
 * RegisterHotKey, UnregisterHotKey, SystemParametersInfoA and ExitWindowsEx only report on
 * stderr what they were asked and answer success: nothing logs off or shuts down. */
#include <stdio.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>

static Display *display;

short GetAsyncKeyState(int vk)
{
    char keys[32];
    KeySym sym[2] = {NoSymbol, NoSymbol};
    int i;
    KeyCode code;
    if (vk >= 0x70 && vk <= 0x87) sym[0] = XK_F1 + (vk - 0x70);
    if (vk == 0x10) sym[0] = XK_Shift_L, sym[1] = XK_Shift_R;
    if (vk == 0x11) sym[0] = XK_Control_L, sym[1] = XK_Control_R;
    if (vk == 0x12) sym[0] = XK_Alt_L, sym[1] = XK_Alt_R;
    if (!display && !(display = XOpenDisplay(NULL))) return 0;
    XQueryKeymap(display, keys);
    for (i = 0; i < 2; i++)
        if (sym[i] != NoSymbol && (code = XKeysymToKeycode(display, sym[i])) && (keys[code / 8] & (1 << (code % 8))))
            return (short)0x8000;
    return 0;
}

/* The running Mono, which holds the window behind the handle. */
typedef struct _MonoObject MonoObject;
extern void *mono_image_loaded(const char *name);
extern void *mono_class_from_name(void *image, const char *space, const char *name);
extern void *mono_class_get_method_from_name(void *klass, const char *name, int params);
extern void *mono_class_get_parent(void *klass);
extern void *mono_object_get_class(MonoObject *obj);
extern MonoObject *mono_runtime_invoke(void *method, void *obj, void **params, MonoObject **exc);

/* Calls the method of that name, with no arguments, on the control behind the handle. */
static void call_control(void *hwnd, const char *name)
{
    void *forms, *klass, *method = NULL, *args[1] = {&hwnd};
    MonoObject *box, *exc = NULL;
    /* Control.FromHandle(hwnd).name() */
    if (!(forms = mono_image_loaded("System.Windows.Forms"))) return;
    klass = mono_class_from_name(forms, "System.Windows.Forms", "Control");
    box = mono_runtime_invoke(mono_class_get_method_from_name(klass, "FromHandle", 1), NULL, args, &exc);
    if (!box || exc) return;
    for (klass = mono_object_get_class(box); klass && !method; klass = mono_class_get_parent(klass))
        method = mono_class_get_method_from_name(klass, name, 0);
    if (method) mono_runtime_invoke(method, box, NULL, &exc);
}

int SendMessageA(void *hwnd, int msg, int wparam, int lparam)
{
    if (msg != 0x302) {
        fprintf(stderr, "user32 stand-in: SendMessageA(%p, 0x%x, %d, %d)\n", hwnd, msg, wparam, lparam);
        return 0;
    }
    call_control(hwnd, "Paste"); /* WM_PASTE */
    return 0;
}

int RegisterHotKey(void *hwnd, int id, int modifiers, int vk)
{
    fprintf(stderr, "user32 stand-in: RegisterHotKey(id 0x%x, modifiers %d, key %d)\n", id, modifiers, vk);
    return 1;
}

int UnregisterHotKey(void *hwnd, int id)
{
    fprintf(stderr, "user32 stand-in: UnregisterHotKey(id 0x%x)\n", id);
    return 1;
}

int SetWindowPos(void *hwnd, int after, int x, int y, int cx, int cy, int flags)
{
    fprintf(stderr, "user32 stand-in: SetWindowPos(%p, after %d, flags 0x%x)\n", hwnd, after, flags);
    /* Unless SWP_NOACTIVATE: Activate asks the window manager, where there is one; Focus gives the
     * form's own control the keyboard back, as activation does on Windows. */
    if (!(flags & 0x10)) {
        call_control(hwnd, "Activate");
        call_control(hwnd, "Focus");
    }
    return 1;
}

/* The wallpaper action (20) takes a file name; the others a number. */
int SystemParametersInfoA(int action, int param, void *pv, int winini)
{
    if (action == 20)
        fprintf(stderr, "user32 stand-in: SystemParametersInfoA(%d, %d, \"%s\", %d)\n", action, param, pv ? (char *)pv : "", winini);
    else
        fprintf(stderr, "user32 stand-in: SystemParametersInfoA(%d, %d, %ld, %d)\n", action, param, (long)pv, winini);
    return 1;
}

int ExitWindowsEx(int flags, int reserved)
{
    fprintf(stderr, "user32 stand-in: ExitWindowsEx(%d, %d)\n", flags, reserved);
    return 1;
}
