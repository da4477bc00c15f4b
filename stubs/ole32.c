/*
 * Stand-in for the Windows spell checker (the COM SpellCheckerFactory in Windows 8 and later),
 * built as libole32.so. Under Mono, `New SpellCheckerFactoryCoClass()` calls CoCreateInstance
 * in ole32.dll; with this library on LD_LIBRARY_PATH that call lands here. It implements the
 * factory, the checker, the spelling-error enumerator and error objects, and the string
 * enumerator, with their vtables in the order SpellCheckManager.vb declares them. The checking
 * itself is done by Hunspell with the system's dictionaries (/usr/share/hunspell). Members that
 * SpellCheckManager never calls answer E_NOTIMPL. Strings handed back are malloc'd UTF-16,
 * because Mono's Marshal.FreeCoTaskMem is free().
 */
#include <hunspell/hunspell.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>

typedef int32_t HRESULT;
typedef uint16_t WCHAR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define S_OK 0
#define S_FALSE 1
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_POINTER ((HRESULT)0x80004003)
#define E_INVALIDARG ((HRESULT)0x80070057)
#define E_OUTOFMEMORY ((HRESULT)0x8007000E)
#define CLASS_E_CLASSNOTAVAILABLE ((HRESULT)0x80040111)

static const GUID IID_IUnknown = {0x00000000, 0x0000, 0x0000, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IEnumString = {0x00000101, 0x0000, 0x0000, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_ISpellCheckerFactory = {0x8E018A9D, 0x2415, 0x4677, {0xBF, 0x08, 0x79, 0x4E, 0xA6, 0x1F, 0x94, 0xBB}};
static const GUID IID_ISpellChecker = {0xB6FD0B71, 0xE2BC, 0x4653, {0x8D, 0x05, 0xF1, 0x97, 0xE4, 0x12, 0x77, 0x0B}};
static const GUID IID_IEnumSpellingError = {0x803E3BD4, 0x2828, 0x4410, {0x82, 0x90, 0x41, 0x8D, 0x1D, 0x73, 0xC7, 0x62}};
static const GUID IID_ISpellingError = {0xB7C82D61, 0xFBE8, 0x4B47, {0x9B, 0x27, 0x6C, 0x0D, 0x2E, 0x0D, 0xE0, 0xA3}};
static const GUID CLSID_SpellCheckerFactory = {0x7AB36653, 0x1796, 0x484B, {0xBD, 0xFA, 0xE7, 0x4F, 0x1D, 0xB7, 0xC1, 0xDC}};

/* Every object starts with its vtable pointer, then the shared COM header. */
typedef struct Object Object;
typedef struct {
    HRESULT (*QueryInterface)(Object *self, const GUID *iid, void **out);
    uint32_t (*AddRef)(Object *self);
    uint32_t (*Release)(Object *self);
    void *methods[];
} VTable;

struct Object {
    const VTable *vtable;
    uint32_t refs;
    const GUID *iid;
    void (*destroy)(Object *self);
};

static HRESULT QueryInterface(Object *self, const GUID *iid, void **out)
{
    if (!out) return E_POINTER;
    if (memcmp(iid, &IID_IUnknown, sizeof(GUID)) && memcmp(iid, self->iid, sizeof(GUID))) {
        *out = NULL;
        return E_NOINTERFACE;
    }
    __atomic_add_fetch(&self->refs, 1, __ATOMIC_SEQ_CST);
    *out = self;
    return S_OK;
}

static uint32_t AddRef(Object *self) { return __atomic_add_fetch(&self->refs, 1, __ATOMIC_SEQ_CST); }

static uint32_t Release(Object *self)
{
    uint32_t left = __atomic_sub_fetch(&self->refs, 1, __ATOMIC_SEQ_CST);
    if (left == 0) {
        if (self->destroy) self->destroy(self);
        free(self);
    }
    return left;
}

static HRESULT NotImplemented(void) { return E_NOTIMPL; }

static void *NewObject(size_t size, const VTable *vtable, const GUID *iid, void (*destroy)(Object *))
{
    Object *obj = calloc(1, size);
    if (!obj) return NULL;
    obj->vtable = vtable;
    obj->refs = 1;
    obj->iid = iid;
    obj->destroy = destroy;
    return obj;
}

/* ── UTF-16 and UTF-8 ──────────────────────────────────────────────────────── */

static size_t Utf16Length(const WCHAR *s)
{
    size_t n = 0;
    while (s[n]) n++;
    return n;
}

static char *ToUtf8(const WCHAR *s, size_t len)
{
    char *out = malloc(len * 3 + 1), *p = out;
    if (!out) return NULL;
    for (size_t i = 0; i < len; i++) {
        uint32_t c = s[i];
        if (c < 0x80) {
            *p++ = (char)c;
        } else if (c < 0x800) {
            *p++ = (char)(0xC0 | (c >> 6));
            *p++ = (char)(0x80 | (c & 0x3F));
        } else {
            *p++ = (char)(0xE0 | (c >> 12));
            *p++ = (char)(0x80 | ((c >> 6) & 0x3F));
            *p++ = (char)(0x80 | (c & 0x3F));
        }
    }
    *p = 0;
    return out;
}

static WCHAR *ToUtf16(const char *s)
{
    const unsigned char *u = (const unsigned char *)s;
    WCHAR *out = malloc((strlen(s) + 1) * sizeof(WCHAR)), *p = out;
    if (!out) return NULL;
    while (*u) {
        uint32_t c;
        if (*u < 0x80) c = *u++;
        else if ((*u & 0xE0) == 0xC0 && u[1]) { c = ((u[0] & 0x1F) << 6) | (u[1] & 0x3F); u += 2; }
        else if ((*u & 0xF0) == 0xE0 && u[1] && u[2]) { c = ((u[0] & 0x0F) << 12) | ((u[1] & 0x3F) << 6) | (u[2] & 0x3F); u += 3; }
        else if (u[1] && u[2] && u[3]) { c = ((u[0] & 0x07) << 18) | ((u[1] & 0x3F) << 12) | ((u[2] & 0x3F) << 6) | (u[3] & 0x3F); u += 4; }
        else break;
        if (c >= 0x10000) {
            c -= 0x10000;
            *p++ = (WCHAR)(0xD800 | (c >> 10));
            *p++ = (WCHAR)(0xDC00 | (c & 0x3FF));
        } else {
            *p++ = (WCHAR)c;
        }
    }
    *p = 0;
    return out;
}

/* Latin, Greek and Cyrillic letters; the multiplication and division signs are not letters. */
static int IsLetter(WCHAR c)
{
    return (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') ||
           (c >= 0xC0 && c <= 0x24F && c != 0xD7 && c != 0xF7) || (c >= 0x370 && c <= 0x52F);
}

static int IsDigit(WCHAR c) { return c >= '0' && c <= '9'; }
static int IsApostrophe(WCHAR c) { return c == '\'' || c == 0x2019; }

/* ── ISpellingError and IEnumSpellingError ─────────────────────────────────── */

typedef struct { Object base; uint32_t start, length; } SpellingError;

static HRESULT Error_get_StartIndex(SpellingError *self, uint32_t *value) { *value = self->start; return S_OK; }
static HRESULT Error_get_Length(SpellingError *self, uint32_t *value) { *value = self->length; return S_OK; }

static const VTable ErrorVTable = {QueryInterface, AddRef, Release,
    {Error_get_StartIndex, Error_get_Length}};

typedef struct { Object base; uint32_t *ranges; size_t count, next; } ErrorEnum;

static void ErrorEnum_Destroy(Object *self) { free(((ErrorEnum *)self)->ranges); }

static HRESULT ErrorEnum_Next(ErrorEnum *self, Object **value)
{
    *value = NULL;
    if (self->next >= self->count) return S_FALSE;
    SpellingError *err = NewObject(sizeof(SpellingError), &ErrorVTable, &IID_ISpellingError, NULL);
    if (!err) return E_OUTOFMEMORY;
    err->start = self->ranges[2 * self->next];
    err->length = self->ranges[2 * self->next + 1];
    self->next++;
    *value = &err->base;
    return S_OK;
}

static const VTable ErrorEnumVTable = {QueryInterface, AddRef, Release, {ErrorEnum_Next}};

/* ── IEnumString ───────────────────────────────────────────────────────────── */

typedef struct { Object base; WCHAR **items; size_t count, next; } StringEnum;

static void StringEnum_Destroy(Object *self)
{
    StringEnum *e = (StringEnum *)self;
    for (size_t i = 0; i < e->count; i++) free(e->items[i]);
    free(e->items);
}

/* Each string handed out is a fresh copy that the caller frees. */
static HRESULT StringEnum_Next(StringEnum *self, uint32_t celt, WCHAR **rgelt, uint32_t *fetched)
{
    uint32_t n = 0;
    while (n < celt && self->next < self->count) {
        size_t bytes = (Utf16Length(self->items[self->next]) + 1) * sizeof(WCHAR);
        rgelt[n] = malloc(bytes);
        if (!rgelt[n]) break;
        memcpy(rgelt[n], self->items[self->next], bytes);
        self->next++;
        n++;
    }
    if (fetched) *fetched = n;
    return n == celt ? S_OK : S_FALSE;
}

static const VTable StringEnumVTable = {QueryInterface, AddRef, Release,
    {StringEnum_Next, NotImplemented, NotImplemented, NotImplemented}};

/* ── ISpellChecker ─────────────────────────────────────────────────────────── */

typedef struct { Object base; Hunhandle *hunspell; } SpellChecker;

static void Checker_Destroy(Object *self) { Hunspell_destroy(((SpellChecker *)self)->hunspell); }

static int WordIsKnown(SpellChecker *self, const WCHAR *word, size_t len)
{
    char *utf8 = ToUtf8(word, len);
    int known = !utf8 || Hunspell_spell(self->hunspell, utf8);
    free(utf8);
    return known;
}

/*
 * A word is a run of letters, with apostrophes allowed between letters. Runs joined to digits,
 * such as "3rd" or "mp3", are skipped. Offsets are in UTF-16 units of text.
 */
static HRESULT Checker_Check(SpellChecker *self, const WCHAR *text, Object **value)
{
    if (!text || !value) return E_POINTER;
    ErrorEnum *e = NewObject(sizeof(ErrorEnum), &ErrorEnumVTable, &IID_IEnumSpellingError, ErrorEnum_Destroy);
    if (!e) return E_OUTOFMEMORY;
    size_t len = Utf16Length(text), capacity = 0, i = 0;
    while (i < len) {
        if (!IsLetter(text[i]) && !IsDigit(text[i])) { i++; continue; }
        size_t start = i;
        int hasDigit = 0;
        while (i < len && (IsLetter(text[i]) || IsDigit(text[i]) ||
               (IsApostrophe(text[i]) && i > start && i + 1 < len && IsLetter(text[i - 1]) && IsLetter(text[i + 1])))) {
            if (IsDigit(text[i])) hasDigit = 1;
            i++;
        }
        if (hasDigit || WordIsKnown(self, text + start, i - start)) continue;
        if (e->count == capacity) {
            capacity = capacity ? capacity * 2 : 16;
            uint32_t *grown = realloc(e->ranges, capacity * 2 * sizeof(uint32_t));
            if (!grown) break;
            e->ranges = grown;
        }
        e->ranges[2 * e->count] = (uint32_t)start;
        e->ranges[2 * e->count + 1] = (uint32_t)(i - start);
        e->count++;
    }
    *value = &e->base;
    return S_OK;
}

static HRESULT Checker_Suggest(SpellChecker *self, const WCHAR *word, Object **value)
{
    if (!word || !value) return E_POINTER;
    StringEnum *e = NewObject(sizeof(StringEnum), &StringEnumVTable, &IID_IEnumString, StringEnum_Destroy);
    if (!e) return E_OUTOFMEMORY;
    char *utf8 = ToUtf8(word, Utf16Length(word));
    char **list = NULL;
    int n = utf8 ? Hunspell_suggest(self->hunspell, &list, utf8) : 0;
    e->items = n > 0 ? calloc((size_t)n, sizeof(WCHAR *)) : NULL;
    for (int k = 0; k < n && e->items; k++) {
        if ((e->items[e->count] = ToUtf16(list[k]))) e->count++;
    }
    if (n > 0) Hunspell_free_list(self->hunspell, &list, n);
    free(utf8);
    *value = &e->base;
    return S_OK;
}

static const VTable CheckerVTable = {QueryInterface, AddRef, Release,
    {NotImplemented, Checker_Check, Checker_Suggest}};

/* ── ISpellCheckerFactory ──────────────────────────────────────────────────── */

/* "en-US" opens /usr/share/hunspell/en_US.aff and .dic. */
static HRESULT Factory_CreateSpellChecker(Object *self, const WCHAR *languageTag, Object **value)
{
    if (!languageTag || !value) return E_POINTER;
    *value = NULL;
    char *tag = ToUtf8(languageTag, Utf16Length(languageTag));
    if (!tag) return E_OUTOFMEMORY;
    for (char *c = tag; *c; c++) {
        if (*c == '-') *c = '_';
        else if (*c == '/' || *c == '.') *c = '?';
    }
    char aff[512], dic[512];
    snprintf(aff, sizeof aff, "/usr/share/hunspell/%s.aff", tag);
    snprintf(dic, sizeof dic, "/usr/share/hunspell/%s.dic", tag);
    free(tag);
    FILE *probe = fopen(dic, "r");
    if (!probe) return E_INVALIDARG;
    fclose(probe);
    SpellChecker *checker = NewObject(sizeof(SpellChecker), &CheckerVTable, &IID_ISpellChecker, Checker_Destroy);
    if (!checker) return E_OUTOFMEMORY;
    checker->hunspell = Hunspell_create(aff, dic);
    *value = &checker->base;
    return S_OK;
}

static const VTable FactoryVTable = {QueryInterface, AddRef, Release,
    {NotImplemented, NotImplemented, Factory_CreateSpellChecker}};

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    if (!out) return E_POINTER;
    *out = NULL;
    if (memcmp(clsid, &CLSID_SpellCheckerFactory, sizeof(GUID))) return CLASS_E_CLASSNOTAVAILABLE;
    Object *factory = NewObject(sizeof(Object), &FactoryVTable, &IID_ISpellCheckerFactory, NULL);
    if (!factory) return E_OUTOFMEMORY;
    HRESULT hr = QueryInterface(factory, iid, out);
    Release(factory);
    return hr;
}
