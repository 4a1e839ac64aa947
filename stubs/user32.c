/* Stand-in for the two functions of Windows' user32 that ScEditOcx declares, for Mono on Linux.
   Built into stubs/libuser32.so, which Mono finds through LD_LIBRARY_PATH before its own
   libMonoSupportW. SendMessageA reads the real control through Mono's embedding API, whose
   functions the mono executable exports. */
#include <stdint.h>
#include <stddef.h>

#define EM_LINEINDEX 0xBB

void *mono_image_loaded(const char *name);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_class_get_method_from_name(void *klass, const char *name, int param_count);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
void *mono_object_unbox(void *obj);

static int32_t locked;

int32_t LockWindowUpdate(int32_t hwnd)
{
    if (hwnd == 0) {
        locked = 0;
        return 1;
    }
    if (locked != 0)
        return 0;
    locked = hwnd;
    return 1;
}

/* EM_LINEINDEX: the index of the first character of line wParam, from
   Control.FromHandle(hwnd).GetFirstCharIndexFromLine(wParam); 0 for other messages. */
int32_t SendMessageA(intptr_t hwnd, int32_t msg, int32_t wparam, intptr_t lparam)
{
    void *image, *control, *result, *exc = NULL, *args[1];
    (void)lparam;
    if (msg != EM_LINEINDEX || (image = mono_image_loaded("System.Windows.Forms")) == NULL)
        return 0;
    args[0] = &hwnd;
    control = mono_runtime_invoke(mono_class_get_method_from_name(
        mono_class_from_name(image, "System.Windows.Forms", "Control"), "FromHandle", 1), NULL, args, &exc);
    if (control == NULL || exc != NULL)
        return 0;
    args[0] = &wparam;
    result = mono_runtime_invoke(mono_class_get_method_from_name(
        mono_class_from_name(image, "System.Windows.Forms", "TextBoxBase"), "GetFirstCharIndexFromLine", 1),
        control, args, &exc);
    if (result == NULL || exc != NULL)
        return 0;
    return *(int32_t *)mono_object_unbox(result);
}
