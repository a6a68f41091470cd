/*
 * Stand-in for the Windows DLL user32.dll, for running SAFGrid under Mono on Linux.
 * It holds only the entry points the library calls: SendMessage and SendMessageA, GetFocus and
 * SetFocus. Under Mono the window handles are those of Mono's own Windows Forms driver, so each
 * call is handed to that driver (System.Windows.Forms.XplatUI), which delivers a message to the
 * window's WndProc, or reads or moves the keyboard focus, as user32 does on Windows. A message
 * the window does not handle returns 0. Outside Mono, or before Windows Forms is loaded, every
 * call does nothing and returns 0.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <stddef.h>

typedef void *(*image_loaded_fn)(const char *name);
typedef void *(*class_from_name_fn)(void *image, const char *name_space, const char *name);
typedef void *(*method_from_name_fn)(void *klass, const char *name, int param_count);
typedef void *(*runtime_invoke_fn)(void *method, void *obj, void **params, void **exc);
typedef void *(*object_unbox_fn)(void *obj);

static runtime_invoke_fn runtime_invoke;
static object_unbox_fn object_unbox;

/* The static method XplatUI.<name> with that many parameters, or NULL. */
static void *xplatui_method(const char *name, int param_count)
{
    image_loaded_fn image_loaded = (image_loaded_fn)dlsym(RTLD_DEFAULT, "mono_image_loaded");
    class_from_name_fn class_from_name = (class_from_name_fn)dlsym(RTLD_DEFAULT, "mono_class_from_name");
    method_from_name_fn method_from_name = (method_from_name_fn)dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    runtime_invoke = (runtime_invoke_fn)dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    object_unbox = (object_unbox_fn)dlsym(RTLD_DEFAULT, "mono_object_unbox");
    if (!image_loaded || !class_from_name || !method_from_name || !runtime_invoke || !object_unbox)
        return NULL;
    void *image = image_loaded("System.Windows.Forms");
    if (!image)
        return NULL;
    void *klass = class_from_name(image, "System.Windows.Forms", "XplatUI");
    return klass ? method_from_name(klass, name, param_count) : NULL;
}

/* Runs the method and returns its IntPtr result, 0 for a void method or an exception. */
static intptr_t invoke(void *method, void **args)
{
    void *exc = NULL;
    void *result;
    if (!method)
        return 0;
    result = runtime_invoke(method, NULL, args, &exc);
    if (exc || !result)
        return 0;
    return *(intptr_t *)object_unbox(result);
}

intptr_t SendMessage(void *hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    static void *method;
    uint32_t message = (uint32_t)msg;
    void *args[4] = { &hwnd, &message, &wparam, &lparam };
    if (!method)
        method = xplatui_method("SendMessage", 4);
    return invoke(method, args);
}

intptr_t SendMessageA(void *hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    return SendMessage(hwnd, msg, wparam, lparam);
}

void *GetFocus(void)
{
    static void *method;
    if (!method)
        method = xplatui_method("GetFocus", 0);
    return (void *)invoke(method, NULL);
}

/* Returns the window that had the focus before, as user32 does. */
void *SetFocus(void *hwnd)
{
    static void *method;
    void *previous = GetFocus();
    void *args[1] = { &hwnd };
    if (!method)
        method = xplatui_method("SetFocus", 1);
    if (method) {
        void *exc = NULL;
        runtime_invoke(method, NULL, args, &exc);
    }
    return previous;
}
