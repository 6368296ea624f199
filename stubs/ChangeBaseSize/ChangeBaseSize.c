/*
 * Stand-in for ChangeBaseSize.dll, the suite's library that re-bases a piece file (.pzo) to
 * another of its sizes; the DLL is a Windows one and not to be had here. Built as
 * libChangeBaseSize.so, the name under which Mono loads `Declare ... Lib "ChangeBaseSize"`.
 *
 * It opens the piece through the ole32 stand-in (libole32.so) and moves every point that carries
 * a rule number by the sum of its rule's steps from the old base size to the new one: the nodes
 * of the outline and of each inner shape, the markers, the text blocks and the grain and text
 * line ends. The records are laid out as clsPZO reads them and modStorage writes them.
 */
#include <glib.h>
#include <stdint.h>
#include <string.h>
#include <strings.h>

typedef int32_t HRESULT;
typedef uint16_t OLECHAR;

/* The codes that modChangeBaseSize.vb declares. */
#define CHANGEBASESIZE_ERROR_INVALID_FILENAME ((int)0xA0000001)
#define CHANGEBASESIZE_ERROR_INVALID_BASE_SIZE ((int)0xA0000002)
#define CHANGEBASESIZE_WARNING_SAME_BASE_SIZE 0x20000003
#define CHANGEBASESIZE_ERROR_UNSUPPORTED_FILE_VERSION ((int)0xA0000004)
#define CHANGEBASESIZE_ERROR_CORRUPTED_FILE ((int)0xA0000006)
#define CHANGEBASESIZE_ERROR_UNKNOWN_INTERNAL_ERROR ((int)0xA0000007)

#define STGM_READ_WRITE_EXCLUSIVE 0x12
#define STGM_CREATE_READ_WRITE_EXCLUSIVE 0x1012

/* ole32's entry points and the vtable slots used (libole32.so lays them out as ole32). */
HRESULT StgOpenStorage(const OLECHAR *name, void *priority, uint32_t mode, void *exclude,
                       uint32_t reserved, void **storage);

typedef struct { void **vtbl; } Com;
typedef uint32_t (*ReleaseFn)(Com *);
typedef HRESULT (*CreateStreamFn)(Com *, const OLECHAR *, uint32_t, uint32_t, uint32_t, Com **);
typedef HRESULT (*OpenStreamFn)(Com *, const OLECHAR *, void *, uint32_t, uint32_t, Com **);
typedef HRESULT (*OpenStorageFn)(Com *, const OLECHAR *, void *, uint32_t, void *, uint32_t, Com **);
typedef HRESULT (*ReadFn)(Com *, void *, uint32_t, uint32_t *);
typedef HRESULT (*WriteFn)(Com *, const void *, uint32_t, uint32_t *);
typedef struct {
    OLECHAR *name;
    uint32_t type;
    uint64_t size;
    uint8_t rest[56];
} StatStg;
typedef HRESULT (*StatFn)(Com *, StatStg *, uint32_t);

static void release(Com *c)
{
    if (c) ((ReleaseFn)c->vtbl[2])(c);
}

static Com *open_storage(Com *parent, const char *name)
{
    Com *child = NULL;
    gunichar2 *wname = g_utf8_to_utf16(name, -1, NULL, NULL, NULL);
    ((OpenStorageFn)parent->vtbl[6])(parent, wname, NULL, STGM_READ_WRITE_EXCLUSIVE, NULL, 0, &child);
    g_free(wname);
    return child;
}

/* The whole stream, or NULL when it is missing. */
static GByteArray *read_stream(Com *storage, const char *name)
{
    Com *stream = NULL;
    StatStg st;
    GByteArray *data = NULL;
    gunichar2 *wname = g_utf8_to_utf16(name, -1, NULL, NULL, NULL);
    if (((OpenStreamFn)storage->vtbl[4])(storage, wname, NULL, STGM_READ_WRITE_EXCLUSIVE, 0, &stream) == 0
        && ((StatFn)stream->vtbl[12])(stream, &st, 1) == 0) {
        data = g_byte_array_sized_new((guint)st.size);
        g_byte_array_set_size(data, (guint)st.size);
        ((ReadFn)stream->vtbl[3])(stream, data->data, data->len, NULL);
    }
    release(stream);
    g_free(wname);
    return data;
}

static int write_stream(Com *storage, const char *name, GByteArray *data)
{
    Com *stream = NULL;
    uint32_t written = 0;
    gunichar2 *wname = g_utf8_to_utf16(name, -1, NULL, NULL, NULL);
    if (((CreateStreamFn)storage->vtbl[3])(storage, wname, STGM_CREATE_READ_WRITE_EXCLUSIVE, 0, 0, &stream) == 0)
        ((WriteFn)stream->vtbl[4])(stream, data->data, data->len, &written);
    release(stream);
    g_free(wname);
    return written == data->len;
}

static int32_t get_i32(const GByteArray *b, size_t at) { int32_t v; memcpy(&v, b->data + at, 4); return v; }
static int16_t get_i16(const GByteArray *b, size_t at) { int16_t v; memcpy(&v, b->data + at, 2); return v; }
static float get_f32(const GByteArray *b, size_t at) { float v; memcpy(&v, b->data + at, 4); return v; }
static void put_f32(GByteArray *b, size_t at, float v) { memcpy(b->data + at, &v, 4); }

/* The rule table: each rule's number and, per size j, its step from size j to size j+1. */
typedef struct {
    int rules, sizes;
    int32_t *numbers;
    float *steps; /* rules x sizes x (x, y) */
} RuleTable;

/* Skips a length byte and its text; 0 when the buffer ends first. */
static int skip_string(const GByteArray *b, size_t *at)
{
    if (*at + 1 > b->len || *at + 1 + b->data[*at] > b->len) return 0;
    *at += 1 + b->data[*at];
    return 1;
}

static int parse_rule_table(const GByteArray *b, RuleTable *t)
{
    size_t at = 4;
    int i, n;
    if (b->len < 4 || !skip_string(b, &at) || !skip_string(b, &at) || at + 4 > b->len) return 0;
    n = get_i32(b, at);
    at += 4;
    for (i = 0; i < n; i++)
        if (!skip_string(b, &at)) return 0;
    t->sizes = n;
    if (at + 4 > b->len) return 0;
    t->rules = get_i32(b, at);
    at += 4;
    if (t->rules < 0 || n < 0) return 0;
    t->numbers = g_new0(int32_t, t->rules + 1);
    for (i = 0; i < t->rules; i++) {
        if (at + 4 > b->len) return 0;
        t->numbers[i] = get_i32(b, at);
        at += 4;
        if (!skip_string(b, &at) || at + 4 > b->len) return 0;
        at += 4;
    }
    if (at + (size_t)t->rules * n * 8 > b->len) return 0;
    t->steps = g_new0(float, (size_t)t->rules * n * 2 + 1);
    memcpy(t->steps, b->data + at, (size_t)t->rules * n * 8);
    return 1;
}

/* How far a point of this rule moves from size `from` to size `to`. */
static void rule_offset(const RuleTable *t, int32_t rule, int from, int to, float *dx, float *dy)
{
    int r, j;
    *dx = *dy = 0;
    if (rule == 0) return;
    for (r = 0; r < t->rules && t->numbers[r] != rule; r++)
        ;
    if (r == t->rules) return;
    for (j = MIN(from, to); j < MAX(from, to) && j < t->sizes; j++) {
        *dx += t->steps[((size_t)r * t->sizes + j) * 2];
        *dy += t->steps[((size_t)r * t->sizes + j) * 2 + 1];
    }
    if (to < from) {
        *dx = -*dx;
        *dy = -*dy;
    }
}

static void move_point(GByteArray *b, size_t x_at, int32_t rule, const RuleTable *t, int from, int to)
{
    float dx, dy;
    rule_offset(t, rule, from, to, &dx, &dy);
    put_f32(b, x_at, get_f32(b, x_at) + dx);
    put_f32(b, x_at + 4, get_f32(b, x_at + 4) + dy);
}

/* Fixed-size records after an Int32 count: x at x_at, y after it, the rule at rule_at. */
static int move_records(GByteArray *b, size_t size, size_t x_at, size_t rule_at, const RuleTable *t,
                        int from, int to)
{
    int32_t i, n;
    if (b->len < 4) return 0;
    n = get_i32(b, 0);
    if (n < 0 || 4 + (size_t)n * size > b->len) return 0;
    for (i = 0; i < n; i++) {
        size_t at = 4 + (size_t)i * size;
        move_point(b, at + x_at, get_i32(b, at + rule_at), t, from, to);
    }
    return 1;
}

/* Text blocks: 32 fixed bytes (x at 6, y at 10, rule at 14), then a length byte and the text. */
static int move_text_blocks(GByteArray *b, const RuleTable *t, int from, int to)
{
    int32_t i, n;
    size_t at = 4;
    if (b->len < 4) return 0;
    n = get_i32(b, 0);
    for (i = 0; i < n; i++) {
        if (at + 33 > b->len) return 0;
        move_point(b, at + 6, get_i32(b, at + 14), t, from, to);
        at += 32;
        if (!skip_string(b, &at)) return 0;
    }
    return 1;
}

/* A line: p1 (x, y), p2 (x, y), then n1 and n2, the rules of its two ends. */
static int move_line(GByteArray *b, const RuleTable *t, int from, int to)
{
    if (b->len < 24) return 0;
    move_point(b, 0, get_i32(b, 16), t, from, to);
    move_point(b, 8, get_i32(b, 20), t, from, to);
    return 1;
}

/* The base index of the size list and the index of `size` in it (-1 when absent). */
static int find_size(const GByteArray *b, const char *size, int *base, int *target)
{
    size_t at = 8;
    int32_t i, n;
    if (b->len < 8) return 0;
    *base = get_i32(b, 0);
    n = get_i32(b, 4);
    *target = -1;
    for (i = 0; i < n; i++) {
        if (at + 1 > b->len || at + 1 + b->data[at] > b->len) return 0;
        if (b->data[at] == strlen(size) && strncasecmp((const char *)b->data + at + 1, size, b->data[at]) == 0 && *target < 0)
            *target = i;
        at += 1 + b->data[at];
    }
    return 1;
}

static int rebase(Com *root, Com *data, const char *size)
{
    static const char *lines[] = {"grain line", "text line"};
    GByteArray *version, *sizes, *rules, *b;
    RuleTable table = {0};
    int base = 0, target = 0, i, result = 0;
    Com *inner;
    char name[16];

    version = read_stream(root, "Version");
    if (!version || version->len < 4) result = CHANGEBASESIZE_ERROR_CORRUPTED_FILE;
    else if (get_i16(version, 0) != 1) result = CHANGEBASESIZE_ERROR_UNSUPPORTED_FILE_VERSION;
    if (version) g_byte_array_unref(version);
    if (result) return result;
    if (!data) return CHANGEBASESIZE_ERROR_CORRUPTED_FILE;

    sizes = read_stream(data, "sizes");
    if (!sizes || !find_size(sizes, size, &base, &target)) result = CHANGEBASESIZE_ERROR_CORRUPTED_FILE;
    else if (target < 0) result = CHANGEBASESIZE_ERROR_INVALID_BASE_SIZE;
    else if (target == base) result = CHANGEBASESIZE_WARNING_SAME_BASE_SIZE;
    rules = result ? NULL : read_stream(data, "rule table");
    if (!result && (!rules || !parse_rule_table(rules, &table))) result = CHANGEBASESIZE_ERROR_CORRUPTED_FILE;

#define MOVE(storage, stream, call)                                                       \
    if (!result && (b = read_stream(storage, stream)) != NULL) {                          \
        if (!(call)) result = CHANGEBASESIZE_ERROR_CORRUPTED_FILE;                        \
        else if (!write_stream(storage, stream, b)) result = CHANGEBASESIZE_ERROR_UNKNOWN_INTERNAL_ERROR; \
        g_byte_array_unref(b);                                                            \
    }
    MOVE(data, "nodes", move_records(b, 22, 5, 13, &table, base, target))
    MOVE(data, "markers", move_records(b, 26, 9, 17, &table, base, target))
    MOVE(data, "text blocks", move_text_blocks(b, &table, base, target))
    for (i = 0; i < 2; i++) MOVE(data, lines[i], move_line(b, &table, base, target))
    for (i = 0; !result; i++) {
        g_snprintf(name, sizeof name, "I%d", i);
        if (!(inner = open_storage(data, name))) break;
        MOVE(inner, "nodes", move_records(b, 22, 5, 13, &table, base, target))
        release(inner);
    }
#undef MOVE
    if (!result) {
        memcpy(sizes->data, &target, 4);
        if (!write_stream(data, "sizes", sizes)) result = CHANGEBASESIZE_ERROR_UNKNOWN_INTERNAL_ERROR;
    }
    if (sizes) g_byte_array_unref(sizes);
    if (rules) g_byte_array_unref(rules);
    g_free(table.numbers);
    g_free(table.steps);
    return result;
}

int ChangeBaseSize(const char *szFilename, const char *szNewBaseSize)
{
    Com *root = NULL, *data;
    int result;
    gunichar2 *wname = szFilename ? g_utf8_to_utf16(szFilename, -1, NULL, NULL, NULL) : NULL;
    if (!wname || StgOpenStorage(wname, NULL, STGM_READ_WRITE_EXCLUSIVE, NULL, 0, (void **)&root) != 0) {
        g_free(wname);
        return CHANGEBASESIZE_ERROR_INVALID_FILENAME;
    }
    g_free(wname);
    data = open_storage(root, "DATA");
    result = rebase(root, data, szNewBaseSize ? szNewBaseSize : "");
    release(data);
    release(root); /* the last reference: the ole32 stand-in writes the file if it changed */
    return result;
}
