/* Stand-in for kernel32.dll's CreateFile (a Windows DLL) on a printer port (a device).
 * Loaded into mono with LD_PRELOAD. "LPT1:" names the file LPT1 in the folder $PORTS_DIR (the
 * current folder when unset). The file is opened through Mono's own
 * System.IO.File.Open(path, mode, access), since Mono's FileStream takes only Mono's handles;
 * the stream's handle is returned, and GC.SuppressFinalize on the stream and its
 * SafeFileHandle leaves the caller's Close as the only close.
 * Build: gcc -shared -fPIC -o createfile.so createfile.c */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct Mono Mono;
extern Mono *mono_get_corlib(void);
extern Mono *mono_class_from_name(Mono *image, const char *name_space, const char *name);
extern Mono *mono_class_get_method_from_name(Mono *klass, const char *name, int param_count);
extern Mono *mono_runtime_invoke(Mono *method, void *obj, void **params, Mono **exc);
extern Mono *mono_string_new(Mono *domain, const char *text);
extern Mono *mono_domain_get(void);
extern void *mono_object_unbox(Mono *obj);

static Mono *invoke(const char *name_space, const char *class_name, const char *method,
                    int count, void *obj, void **params)
{
    Mono *klass = mono_class_from_name(mono_get_corlib(), name_space, class_name);
    Mono *exc = NULL;
    Mono *result = mono_runtime_invoke(mono_class_get_method_from_name(klass, method, count),
                                       obj, params, &exc);
    return exc ? NULL : result;
}

intptr_t CreateFile(const char *name, int32_t access, uint32_t share, void *security,
                    int32_t mode, uint32_t flags, void *template_file)
{
    const char *folder = getenv("PORTS_DIR");
    char path[4096];
    snprintf(path, sizeof path, "%s/%.*s", folder ? folder : ".", (int)strcspn(name, ":"), name);
    void *open_params[] = { mono_string_new(mono_domain_get(), path), &mode, &access };
    Mono *stream = invoke("System.IO", "File", "Open", 3, NULL, open_params);
    if (!stream) return -1;
    Mono *handle = invoke("System.IO", "FileStream", "get_SafeFileHandle", 0, stream, NULL);
    void *stream_param[] = { stream }, *handle_param[] = { handle };
    invoke("System", "GC", "SuppressFinalize", 1, NULL, stream_param);
    invoke("System", "GC", "SuppressFinalize", 1, NULL, handle_param);
    return *(intptr_t *)mono_object_unbox(
        invoke("System.Runtime.InteropServices", "SafeHandle", "DangerousGetHandle", 0, handle, NULL));
}
