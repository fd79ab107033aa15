/* Stand-in helper for COM's proxies (ole32): a forwarding COM object that wraps an interface pointer of
 * the managed host. Mono turns its own COM callable wrappers back into plain managed objects when they
 * come out of a COM call, and Marshal.ReleaseComObject refuses those; a pointer of this proxy is foreign
 * to Mono, so the program gets a COM object. Slot 0 (QueryInterface) wraps its result again (IUnknown
 * always gives the same identity proxy, as COM requires), slots 1 and 2 count references, every other
 * slot jumps to the same slot of the wrapped interface (x86-64). Built into the shim's libraries with
 * shim.c. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define DS_PROXY_SLOTS 64

typedef struct {
    void **vtbl;
    void *inner;
    volatile long refs;
    void *ident;
} DsProxy;

static const unsigned char ds_iid_iunknown[16] = {0, 0, 0, 0, 0, 0, 0, 0, 0xC0, 0, 0, 0, 0, 0, 0, 0x46};

typedef int32_t (*QueryInterfaceFn)(void *, const void *, void **);
typedef uint32_t (*RefFn)(void *);

extern char ds_proxy_thunks[];
__asm__(
    ".text\n"
    ".globl ds_proxy_thunks\n"
    ".hidden ds_proxy_thunks\n"
    ".balign 16\n"
    "ds_proxy_thunks:\n"
    ".set ds_slot, 0\n"
    ".rept 64\n"
    ".balign 16\n"
    "  mov 8(%rdi), %rdi\n"
    "  mov (%rdi), %rax\n"
    "  jmp *(ds_slot*8)(%rax)\n"
    ".set ds_slot, ds_slot+1\n"
    ".endr\n");

static void *ds_proxy_vtbl[DS_PROXY_SLOTS];

static int32_t ds_proxy_qi(DsProxy *p, const void *iid, void **ppv);
static uint32_t ds_proxy_addref(DsProxy *p) { return (uint32_t)__sync_add_and_fetch(&p->refs, 1); }
static uint32_t ds_proxy_release(DsProxy *p)
{
    long n = __sync_sub_and_fetch(&p->refs, 1);
    if (n == 0) {
        ((RefFn)(*(void ***)p->inner)[2])(p->inner);
        if (p->ident != p)
            ds_proxy_release(p->ident);
        free(p);
    }
    return (uint32_t)n;
}

/* Takes over one reference of inner and one of ident (NULL: the new proxy is its own identity). */
static void *ds_proxy_new(void *inner, void *ident)
{
    DsProxy *p;
    if (ds_proxy_vtbl[0] == NULL) {
        for (int i = 3; i < DS_PROXY_SLOTS; i++)
            ds_proxy_vtbl[i] = ds_proxy_thunks + 16 * i;
        ds_proxy_vtbl[1] = (void *)ds_proxy_addref;
        ds_proxy_vtbl[2] = (void *)ds_proxy_release;
        ds_proxy_vtbl[0] = (void *)ds_proxy_qi;
    }
    p = malloc(sizeof(DsProxy));
    p->vtbl = ds_proxy_vtbl;
    p->inner = inner;
    p->refs = 1;
    p->ident = ident != NULL ? ident : p;
    return p;
}

static int32_t ds_proxy_qi(DsProxy *p, const void *iid, void **ppv)
{
    void *q = NULL;
    int32_t hr;
    if (memcmp(iid, ds_iid_iunknown, 16) == 0) {
        ds_proxy_addref(p->ident);
        *ppv = p->ident;
        return 0;
    }
    hr = ((QueryInterfaceFn)(*(void ***)p->inner)[0])(p->inner, iid, &q);
    if (hr < 0 || q == NULL) {
        *ppv = NULL;
        return hr;
    }
    ds_proxy_addref(p->ident);
    *ppv = ds_proxy_new(q, p->ident);
    return hr;
}

/* The innermost interface of a pointer that may be a proxy. */
void *DsProxyInner(void *unk)
{
    while (unk != NULL && *(void ***)unk == ds_proxy_vtbl)
        unk = ((DsProxy *)unk)->inner;
    return unk;
}

/* A new identity proxy (one reference) around unk, an IUnknown that keeps its own reference. */
void *DsProxyWrap(void *unk)
{
    unk = DsProxyInner(unk);
    ((RefFn)(*(void ***)unk)[1])(unk);
    return ds_proxy_new(unk, NULL);
}

