/* Stand-in for the Windows DLLs hid.dll, setupapi.dll, kernel32.dll, user32.dll and ole32.dll:
 * built as libhid.so, libsetupapi.so, libkernel32.so, libuser32.so and libole32.so. Each export
 * hands its arguments on to the Shared Function of the same name in WindowsHost.Shim
 * (WindowsHost.dll beside this library), reached through Mono's embedding API, and then sets
 * errno to the host's last error, which Marshal.GetLastWin32Error reads under Mono. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

typedef void *(*fn_domain_get)(void);
typedef void *(*fn_assembly_open)(void *, const char *);
typedef void *(*fn_get_image)(void *);
typedef void *(*fn_class_from_name)(void *, const char *, const char *);
typedef void *(*fn_method_from_name)(void *, const char *, int);
typedef void *(*fn_runtime_invoke)(void *, void *, void **, void **);
typedef void *(*fn_object_unbox)(void *);
typedef void (*fn_print_exception)(void *);

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
/* The Shim class of each application domain that has called in. */
static struct { void *domain; void *klass; } domains[16];
static int ndomains;

static void *mono(const char *name)
{
    void *f = dlsym(RTLD_DEFAULT, name);
    if (!f) fprintf(stderr, "shim: %s not found\n", name);
    return f;
}

static void *shim_class(void)
{
    void *domain = ((fn_domain_get)mono("mono_domain_get"))();
    void *klass = NULL;
    int i;
    pthread_mutex_lock(&lock);
    for (i = 0; i < ndomains; i++)
        if (domains[i].domain == domain) klass = domains[i].klass;
    if (!klass) {
        Dl_info info;
        char path[4096];
        char *slash;
        void *assembly;
        dladdr((void *)shim_class, &info);
        strncpy(path, info.dli_fname, sizeof(path) - 32);
        path[sizeof(path) - 32] = 0;
        slash = strrchr(path, '/');
        strcpy(slash ? slash + 1 : path, "WindowsHost.dll");
        assembly = ((fn_assembly_open)mono("mono_domain_assembly_open"))(domain, path);
        if (assembly)
            klass = ((fn_class_from_name)mono("mono_class_from_name"))(
                ((fn_get_image)mono("mono_assembly_get_image"))(assembly), "WindowsHost", "Shim");
        if (!klass) fprintf(stderr, "shim: WindowsHost.Shim not found in %s\n", path);
        else if (ndomains < 16) {
            domains[ndomains].domain = domain;
            domains[ndomains].klass = klass;
            ndomains++;
        }
    }
    pthread_mutex_unlock(&lock);
    return klass;
}

/* Calls WindowsHost.Shim.<name>(IntPtr...) As IntPtr. */
static intptr_t invoke(void *klass, const char *name, int argc, intptr_t *argv)
{
    void *args[8];
    void *exc = NULL;
    void *method, *result;
    int i;
    if (!klass) return 0;
    method = ((fn_method_from_name)mono("mono_class_get_method_from_name"))(klass, name, argc);
    if (!method) {
        fprintf(stderr, "shim: WindowsHost.Shim.%s not found\n", name);
        return 0;
    }
    for (i = 0; i < argc; i++) args[i] = &argv[i];
    result = ((fn_runtime_invoke)mono("mono_runtime_invoke"))(method, NULL, args, &exc);
    if (exc) {
        ((fn_print_exception)mono("mono_print_unhandled_exception"))(exc);
        return 0;
    }
    return result ? *(intptr_t *)((fn_object_unbox)mono("mono_object_unbox"))(result) : 0;
}

static intptr_t call(const char *name, int argc, intptr_t *argv)
{
    void *klass = shim_class();
    intptr_t r = invoke(klass, name, argc, argv);
    errno = (int)invoke(klass, "LastError", 0, NULL);
    return r;
}

#define A(x) ((intptr_t)(x))

/* hid.dll */
void HidD_GetHidGuid(void *guid)
{ intptr_t a[] = { A(guid) }; call("HidD_GetHidGuid", 1, a); }
int HidD_GetAttributes(void *h, void *attributes)
{ intptr_t a[] = { A(h), A(attributes) }; return (int)call("HidD_GetAttributes", 2, a); }
int HidD_GetPreparsedData(void *h, void *preparsed)
{ intptr_t a[] = { A(h), A(preparsed) }; return (int)call("HidD_GetPreparsedData", 2, a); }
int HidD_FreePreparsedData(void *preparsed)
{ intptr_t a[] = { A(preparsed) }; return (int)call("HidD_FreePreparsedData", 1, a); }
int HidP_GetCaps(void *preparsed, void *caps)
{ intptr_t a[] = { A(preparsed), A(caps) }; return (int)call("HidP_GetCaps", 2, a); }
int HidD_GetNumInputBuffers(void *h, void *count)
{ intptr_t a[] = { A(h), A(count) }; return (int)call("HidD_GetNumInputBuffers", 2, a); }
int HidD_FlushQueue(void *h)
{ intptr_t a[] = { A(h) }; return (int)call("HidD_FlushQueue", 1, a); }
int HidD_GetInputReport(void *h, void *buffer, int length)
{ intptr_t a[] = { A(h), A(buffer), A(length) }; return (int)call("HidD_GetInputReport", 3, a); }

/* setupapi.dll */
void *SetupDiGetClassDevs(void *guid, void *enumerator, void *parent, int flags)
{ intptr_t a[] = { A(guid), A(enumerator), A(parent), A(flags) }; return (void *)call("SetupDiGetClassDevs", 4, a); }
int SetupDiEnumDeviceInterfaces(void *set, void *info, void *guid, int index, void *data)
{ intptr_t a[] = { A(set), A(info), A(guid), A(index), A(data) }; return (int)call("SetupDiEnumDeviceInterfaces", 5, a); }
int SetupDiGetDeviceInterfaceDetail(void *set, void *data, void *detail, int size, void *required, void *info)
{ intptr_t a[] = { A(set), A(data), A(detail), A(size), A(required), A(info) }; return (int)call("SetupDiGetDeviceInterfaceDetail", 6, a); }
int SetupDiDestroyDeviceInfoList(void *set)
{ intptr_t a[] = { A(set) }; return (int)call("SetupDiDestroyDeviceInfoList", 1, a); }

/* kernel32.dll */
void *CreateFile(const char *name, int access, int share, void *security, int disposition, int flags, void *templ)
{ intptr_t a[] = { A(name), A(access), A(share), A(security), A(disposition), A(flags), A(templ) }; return (void *)call("CreateFile", 7, a); }
int FormatMessage(int flags, void *source, int id, int language, char *buffer, int size, void *arguments)
{ intptr_t a[] = { A(flags), A(source), A(id), A(language), A(buffer), A(size), A(arguments) }; return (int)call("FormatMessage", 7, a); }

/* user32.dll */
void *RegisterDeviceNotification(void *recipient, void *filter, int flags)
{ intptr_t a[] = { A(recipient), A(filter), A(flags) }; return (void *)call("RegisterDeviceNotification", 3, a); }
int UnregisterDeviceNotification(void *handle)
{ intptr_t a[] = { A(handle) }; return (int)call("UnregisterDeviceNotification", 1, a); }

/* ole32.dll */
int CoCreateInstance(void *clsid, void *outer, int context, void *iid, void *object)
{ intptr_t a[] = { A(clsid), A(outer), A(context), A(iid), A(object) }; return (int)call("CoCreateInstance", 5, a); }
