/* Stand-in for Windows' user32.dll under Mono: exports SendMessage and hands each call to the
   managed User32Stub.ListViewMessages.SendMessage (User32Stub.dll beside this library) through
   Mono's embedding API, which the mono executable exports. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <string.h>

void *mono_domain_get(void);
void *mono_domain_assembly_open(void *domain, const char *name);
void *mono_assembly_get_image(void *assembly);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_class_get_method_from_name(void *klass, const char *name, int param_count);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
void *mono_object_unbox(void *obj);

static void *method;

int SendMessage(void *hWnd, int msg, int wParam, void *lParam)
{
    if (!method) {
        Dl_info info;
        char path[4096];
        dladdr((void *)SendMessage, &info);
        strncpy(path, info.dli_fname, sizeof path - 32);
        path[sizeof path - 32] = 0;
        char *slash = strrchr(path, '/');
        strcpy(slash ? slash + 1 : path, "User32Stub.dll");
        void *assembly = mono_domain_assembly_open(mono_domain_get(), path);
        if (!assembly)
            return 0;
        void *klass = mono_class_from_name(mono_assembly_get_image(assembly), "User32Stub", "ListViewMessages");
        method = klass ? mono_class_get_method_from_name(klass, "SendMessage", 4) : NULL;
        if (!method)
            return 0;
    }
    void *args[] = { &hWnd, &msg, &wParam, &lParam };
    void *exc = NULL;
    void *result = mono_runtime_invoke(method, NULL, args, &exc);
    return exc || !result ? 0 : *(int *)mono_object_unbox(result);
}
