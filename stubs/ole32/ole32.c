/*
 * Stand-in for ole32.dll's structured storage (StgCreateDocfile, StgOpenStorage, StgIsStorageFile
 * and the IStorage/IStream objects they hand out), which is a Windows DLL not to be had here.
 * Built as libole32.so, the name under which Mono loads DllImport("ole32.dll").
 *
 * A root storage reads the whole compound file into memory through libgsf (GsfInfileMSOle).
 * Every storage and stream opened below it holds a reference on the root, and when the last
 * reference goes, the root writes the file back through libgsf (GsfOutfileMSOle) if anything
 * changed; StgCreateDocfile writes the new file at once, as ole32 creates it. The objects answer
 * through COM vtables laid out as ole32's; the slots that DXFASTM does not call answer E_NOTIMPL.
 */
#include <gsf/gsf-infile-msole.h>
#include <gsf/gsf-infile.h>
#include <gsf/gsf-input-stdio.h>
#include <gsf/gsf-outfile-msole.h>
#include <gsf/gsf-outfile.h>
#include <gsf/gsf-output-stdio.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef int32_t HRESULT;
typedef uint16_t OLECHAR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define S_OK 0
#define S_FALSE 1
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_POINTER ((HRESULT)0x80004003)
#define STG_E_FILENOTFOUND ((HRESULT)0x80030002)
#define STG_E_PATHNOTFOUND ((HRESULT)0x80030003)
#define STG_E_ACCESSDENIED ((HRESULT)0x80030005)
#define STG_E_FILEALREADYEXISTS ((HRESULT)0x80030050)
#define STG_E_INVALIDNAME ((HRESULT)0x800300FC)

#define STGM_WRITE 0x1
#define STGM_READWRITE 0x2
#define STGM_CREATE 0x1000
#define STATFLAG_NONAME 1
#define STGTY_STORAGE 1
#define STGTY_STREAM 2

typedef struct {
    OLECHAR *pwcsName;
    uint32_t type;
    uint64_t cbSize;
    uint64_t mtime, ctime, atime;
    uint32_t grfMode, grfLocksSupported;
    GUID clsid;
    uint32_t grfStateBits, reserved;
} STATSTG;

/* One element of the file: a storage with children, or a stream with its bytes. */
typedef struct Node {
    char *name;
    int is_storage;
    struct Node *children, *next;
    uint8_t *data;
    size_t size;
} Node;

typedef struct {
    char *path;
    Node *tree;
    int refs, dirty, writable;
} Root;

typedef struct {
    const void **vtbl;
    int refs;
    Root *root;
    Node *node;
    uint32_t mode;
    size_t pos; /* streams only */
} Obj;

static const void *storage_vtbl[18];
static const void *stream_vtbl[14];

static Node *node_new(const char *name, int is_storage)
{
    Node *n = g_new0(Node, 1);
    n->name = g_strdup(name);
    n->is_storage = is_storage;
    return n;
}

static void node_free(Node *n)
{
    while (n) {
        Node *next = n->next;
        node_free(n->children);
        g_free(n->name);
        g_free(n->data);
        g_free(n);
        n = next;
    }
}

/* Element names compare without regard to case, as in compound files. */
static Node **node_find(Node *parent, const char *name)
{
    Node **p;
    gchar *want = g_utf8_casefold(name, -1);
    for (p = &parent->children; *p; p = &(*p)->next) {
        gchar *have = g_utf8_casefold((*p)->name, -1);
        int same = strcmp(want, have) == 0;
        g_free(have);
        if (same) break;
    }
    g_free(want);
    return p;
}

static void node_read(Node *parent, GsfInfile *in)
{
    int i, count = gsf_infile_num_children(in);
    Node **tail = &parent->children;
    for (i = 0; i < count; i++) {
        GsfInput *child = gsf_infile_child_by_index(in, i);
        int is_storage = GSF_IS_INFILE(child) && gsf_infile_num_children(GSF_INFILE(child)) >= 0;
        Node *n = node_new(gsf_infile_name_by_index(in, i), is_storage);
        if (is_storage) {
            node_read(n, GSF_INFILE(child));
        } else {
            n->size = (size_t)gsf_input_size(child);
            n->data = g_malloc(n->size ? n->size : 1);
            if (n->size) gsf_input_read(child, n->size, n->data);
        }
        g_object_unref(child);
        *tail = n;
        tail = &n->next;
    }
}

static gboolean node_write(Node *parent, GsfOutfile *out)
{
    gboolean ok = TRUE;
    Node *n;
    for (n = parent->children; n && ok; n = n->next) {
        GsfOutput *child = gsf_outfile_new_child(out, n->name, n->is_storage);
        if (!child) return FALSE;
        if (n->is_storage) ok = node_write(n, GSF_OUTFILE(child));
        else if (n->size) ok = gsf_output_write(child, n->size, n->data);
        ok = gsf_output_close(child) && ok;
        g_object_unref(child);
    }
    return ok;
}

static gboolean root_save(Root *r)
{
    gboolean ok;
    GsfOutput *sink = gsf_output_stdio_new(r->path, NULL);
    GsfOutfile *out;
    if (!sink) return FALSE;
    out = gsf_outfile_msole_new(sink);
    ok = node_write(r->tree, out);
    ok = gsf_output_close(GSF_OUTPUT(out)) && ok;
    g_object_unref(out); /* closing the outfile closed the sink */
    g_object_unref(sink);
    return ok;
}

static void root_release(Root *r)
{
    if (--r->refs > 0) return;
    if (r->dirty && !root_save(r)) fprintf(stderr, "ole32 stand-in: cannot write %s\n", r->path);
    node_free(r->tree);
    g_free(r->path);
    g_free(r);
}

static Obj *obj_new(const void **vtbl, Root *root, Node *node, uint32_t mode)
{
    Obj *o = g_new0(Obj, 1);
    o->vtbl = vtbl;
    o->refs = 1;
    o->root = root;
    o->node = node;
    o->mode = mode;
    root->refs++;
    return o;
}

static char *name_from_bstr(const OLECHAR *name)
{
    return name ? g_utf16_to_utf8(name, -1, NULL, NULL, NULL) : NULL;
}

/* IUnknown */
static const GUID IID_IUnknown = {0x00000000, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IStorage = {0x0000000B, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IStream = {0x0000000C, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};

static HRESULT obj_QueryInterface(Obj *self, const GUID *riid, void **ppv)
{
    const GUID *own = self->vtbl == storage_vtbl ? &IID_IStorage : &IID_IStream;
    if (!ppv) return E_POINTER;
    if (memcmp(riid, &IID_IUnknown, sizeof(GUID)) && memcmp(riid, own, sizeof(GUID))) {
        *ppv = NULL;
        return E_NOINTERFACE;
    }
    self->refs++;
    *ppv = self;
    return S_OK;
}

static uint32_t obj_AddRef(Obj *self)
{
    return ++self->refs;
}

static uint32_t obj_Release(Obj *self)
{
    int left = --self->refs;
    if (left == 0) {
        root_release(self->root);
        g_free(self);
    }
    return left;
}

static HRESULT not_implemented(void)
{
    return E_NOTIMPL;
}

/* IStorage: finds or creates the named child of this storage. */
static HRESULT storage_element(Obj *self, const OLECHAR *pwcsName, uint32_t grfMode, int create,
                               int is_storage, void **out)
{
    char *name;
    Node **slot;
    if (!out) return E_POINTER;
    *out = NULL;
    name = name_from_bstr(pwcsName);
    if (!name || !*name) {
        g_free(name);
        return STG_E_INVALIDNAME;
    }
    slot = node_find(self->node, name);
    if (create) {
        if (!self->root->writable) {
            g_free(name);
            return STG_E_ACCESSDENIED;
        }
        if (*slot && !(grfMode & STGM_CREATE)) {
            g_free(name);
            return STG_E_FILEALREADYEXISTS;
        }
        if (*slot) { /* STGM_CREATE replaces the element */
            Node *old = *slot;
            *slot = old->next;
            old->next = NULL;
            node_free(old);
            slot = node_find(self->node, name);
        }
        *slot = node_new(name, is_storage);
        self->root->dirty = 1;
    } else if (!*slot || (*slot)->is_storage != is_storage) {
        g_free(name);
        return STG_E_FILENOTFOUND;
    }
    g_free(name);
    *out = obj_new(is_storage ? storage_vtbl : stream_vtbl, self->root, *slot, grfMode);
    return S_OK;
}

static HRESULT storage_CreateStream(Obj *self, const OLECHAR *pwcsName, uint32_t grfMode,
                                    uint32_t reserved1, uint32_t reserved2, void **ppstm)
{
    return storage_element(self, pwcsName, grfMode, 1, 0, ppstm);
}

static HRESULT storage_OpenStream(Obj *self, const OLECHAR *pwcsName, void *reserved1,
                                  uint32_t grfMode, uint32_t reserved2, void **ppstm)
{
    return storage_element(self, pwcsName, grfMode, 0, 0, ppstm);
}

static HRESULT storage_CreateStorage(Obj *self, const OLECHAR *pwcsName, uint32_t grfMode,
                                     uint32_t reserved1, uint32_t reserved2, void **ppstg)
{
    return storage_element(self, pwcsName, grfMode, 1, 1, ppstg);
}

static HRESULT storage_OpenStorage(Obj *self, const OLECHAR *pwcsName, void *pstgPriority,
                                   uint32_t grfMode, void *snbExclude, uint32_t reserved,
                                   void **ppstg)
{
    return storage_element(self, pwcsName, grfMode, 0, 1, ppstg);
}

/* IStream */
static HRESULT stream_Read(Obj *self, void *pv, uint32_t cb, uint32_t *pcbRead)
{
    Node *n = self->node;
    size_t count = self->pos < n->size ? n->size - self->pos : 0;
    if (count > cb) count = cb;
    if (count) memcpy(pv, n->data + self->pos, count);
    self->pos += count;
    if (pcbRead) *pcbRead = (uint32_t)count;
    return S_OK;
}

static HRESULT stream_Write(Obj *self, const void *pv, uint32_t cb, uint32_t *pcbWritten)
{
    Node *n = self->node;
    if (pcbWritten) *pcbWritten = 0;
    if (!self->root->writable) return STG_E_ACCESSDENIED;
    if (self->pos + cb > n->size) {
        n->data = g_realloc(n->data, self->pos + cb);
        if (self->pos > n->size) memset(n->data + n->size, 0, self->pos - n->size);
        n->size = self->pos + cb;
    }
    if (cb) memcpy(n->data + self->pos, pv, cb);
    self->pos += cb;
    self->root->dirty = 1;
    if (pcbWritten) *pcbWritten = cb;
    return S_OK;
}

static HRESULT obj_Stat(Obj *self, STATSTG *st, uint32_t grfStatFlag)
{
    if (!st) return E_POINTER;
    memset(st, 0, sizeof *st);
    if (!(grfStatFlag & STATFLAG_NONAME))
        st->pwcsName = g_utf8_to_utf16(self->node->name, -1, NULL, NULL, NULL);
    st->type = self->node->is_storage ? STGTY_STORAGE : STGTY_STREAM;
    st->cbSize = self->node->size;
    st->grfMode = self->mode;
    return S_OK;
}

static const void *storage_vtbl[18] = {
    obj_QueryInterface, obj_AddRef, obj_Release,
    storage_CreateStream, storage_OpenStream, storage_CreateStorage, storage_OpenStorage,
    not_implemented, not_implemented, not_implemented, not_implemented, not_implemented,
    not_implemented, not_implemented, not_implemented, not_implemented, not_implemented,
    obj_Stat};

static const void *stream_vtbl[14] = {
    obj_QueryInterface, obj_AddRef, obj_Release,
    stream_Read, stream_Write,
    not_implemented, not_implemented, not_implemented, not_implemented, not_implemented,
    not_implemented, not_implemented,
    obj_Stat, not_implemented};

/* The root storage of the file; the Obj holds the root's first reference. */
static void *root_open(char *path, Node *tree, uint32_t grfMode)
{
    Root *r = g_new0(Root, 1);
    r->path = path;
    r->tree = tree;
    r->writable = (grfMode & (STGM_WRITE | STGM_READWRITE)) != 0;
    return obj_new(storage_vtbl, r, tree, grfMode);
}

HRESULT StgIsStorageFile(const OLECHAR *pwcsName)
{
    static const uint8_t signature[8] = {0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1};
    uint8_t head[8];
    char *path = name_from_bstr(pwcsName);
    FILE *f = path ? fopen(path, "rb") : NULL;
    size_t got;
    g_free(path);
    if (!f) return STG_E_FILENOTFOUND;
    got = fread(head, 1, sizeof head, f);
    fclose(f);
    return got == sizeof head && memcmp(head, signature, sizeof head) == 0 ? S_OK : S_FALSE;
}

HRESULT StgCreateDocfile(const OLECHAR *pwcsName, uint32_t grfMode, uint32_t reserved,
                         void **ppstgOpen)
{
    char *path;
    void *stg;
    if (!ppstgOpen) return E_POINTER;
    *ppstgOpen = NULL;
    path = name_from_bstr(pwcsName);
    if (!path) return STG_E_INVALIDNAME;
    if (!(grfMode & STGM_CREATE) && access(path, F_OK) == 0) {
        g_free(path);
        return STG_E_FILEALREADYEXISTS;
    }
    stg = root_open(path, node_new("Root Entry", 1), grfMode | STGM_READWRITE);
    /* As ole32 does, the file is created at once, so a folder that cannot hold it fails here. */
    if (!root_save(((Obj *)stg)->root)) {
        obj_Release(stg);
        return STG_E_PATHNOTFOUND;
    }
    ((Obj *)stg)->root->dirty = 1; /* a new file is written even if left empty */
    *ppstgOpen = stg;
    return S_OK;
}

HRESULT StgOpenStorage(const OLECHAR *pwcsName, void *pstgPriority, uint32_t grfMode,
                       void *snbExclude, uint32_t reserved, void **ppstgOpen)
{
    char *path;
    GsfInput *input;
    GsfInfile *infile;
    Node *tree;
    if (!ppstgOpen) return E_POINTER;
    *ppstgOpen = NULL;
    path = name_from_bstr(pwcsName);
    input = path ? gsf_input_stdio_new(path, NULL) : NULL;
    if (!input) {
        g_free(path);
        return STG_E_FILENOTFOUND;
    }
    infile = gsf_infile_msole_new(input, NULL);
    g_object_unref(input);
    if (!infile) { /* the file exists but is not a compound file */
        g_free(path);
        return STG_E_FILEALREADYEXISTS;
    }
    tree = node_new("Root Entry", 1);
    node_read(tree, infile);
    g_object_unref(infile);
    *ppstgOpen = root_open(path, tree, grfMode);
    return S_OK;
}
