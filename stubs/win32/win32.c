/*
 * Stand-in for the Windows system DLLs the viewer calls through DllImport / Declare:
 * kernel32, user32, gdi32, shell32, shcore, ole32, comctl32, windowscodecs and wpfgfx_v0400.
 * Mono reaches it through the dllmap entries in the X.dll.config / build.exe.config files
 * beside each assembly (see stubs.targets).
 *
 * Strings: CharSet.Auto and Ansi arrive as UTF-8 under Mono on Linux (and Mono looks up the
 * exact name first, then the "A" name); CharSet.Unicode arrives as UTF-16.
 *
 * Real work: file search and attributes over stat/readdir ('\' is read as '/', wildcards
 * matched as Windows does, attributes and FILETIMEs in Windows form), memory moves, thread and
 * process ids, dlopen-based module calls, SHFileOperation copy/move/rename/delete, and the
 * paint path (BeginPaint / SetDIBitsToDevice / EndPaint put the DIB into the X11 window).
 * Everything else is plain: there is no Windows to talk to.
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdlib.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <errno.h>
#include <time.h>
#include <dirent.h>
#include <dlfcn.h>
#include <fcntl.h>
#include <unistd.h>
#include <pthread.h>
#include <sys/stat.h>
#include <sys/types.h>
#include <sys/syscall.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

#define EXPORT __attribute__((visibility("default")))

typedef int32_t BOOL;
typedef uint32_t DWORD;
typedef int32_t HRESULT;
typedef void *HANDLE;
typedef intptr_t LRESULT;

#define S_OK 0
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_FAIL ((HRESULT)0x80004005)
#define INVALID_HANDLE ((HANDLE)(intptr_t)-1)

/* ------------------------------------------------------------------ records */

typedef struct { uint32_t low, high; } FILETIME;

typedef struct {
    uint32_t attributes;
    FILETIME creation, last_access, last_write;
    uint32_t size_high, size_low;
} FILE_ATTRIBUTE_DATA; /* 36 bytes */

/* WIN32_FIND_DATA as the VB structure marshals it (Pack 1, CharSet.Auto = 1-byte chars on
 * Mono/Linux). The VB structure has one more managed field after these; it is left alone. */
typedef struct __attribute__((packed)) {
    FILE_ATTRIBUTE_DATA data;
    uint32_t reserved0, reserved1;
    char file_name[260];
    char alternate_file_name[14];
} FIND_DATA;

#define FA_READONLY 0x1
#define FA_HIDDEN 0x2
#define FA_DIRECTORY 0x10
#define FA_ARCHIVE 0x20
#define FA_REPARSE_POINT 0x400

/* ------------------------------------------------------------------ helpers */

static char *unix_path(const char *p)
{
    char *s = strdup(p ? p : "");
    for (char *c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

static FILETIME to_filetime(struct timespec ts)
{
    uint64_t v = ((uint64_t)(ts.tv_sec + 11644473600LL)) * 10000000ULL + (uint64_t)ts.tv_nsec / 100;
    FILETIME f = { (uint32_t)v, (uint32_t)(v >> 32) };
    return f;
}

static void fill_attribute_data(const char *name, const struct stat *st, int is_link, FILE_ATTRIBUTE_DATA *d)
{
    const char *base = strrchr(name, '/');
    base = base ? base + 1 : name;
    uint32_t a = S_ISDIR(st->st_mode) ? FA_DIRECTORY : FA_ARCHIVE;
    if (!(st->st_mode & S_IWUSR)) a |= FA_READONLY;
    if (base[0] == '.' && strcmp(base, ".") && strcmp(base, "..")) a |= FA_HIDDEN;
    if (is_link) a |= FA_REPARSE_POINT;
    d->attributes = a;
    /* Linux keeps no creation time in stat: the older of change and write time stands in. */
    struct timespec c = st->st_ctim;
    if (st->st_mtim.tv_sec < c.tv_sec || (st->st_mtim.tv_sec == c.tv_sec && st->st_mtim.tv_nsec < c.tv_nsec))
        c = st->st_mtim;
    d->creation = to_filetime(c);
    d->last_access = to_filetime(st->st_atim);
    d->last_write = to_filetime(st->st_mtim);
    uint64_t size = S_ISDIR(st->st_mode) ? 0 : (uint64_t)st->st_size;
    d->size_high = (uint32_t)(size >> 32);
    d->size_low = (uint32_t)size;
}

static int stat_entry(const char *path, FILE_ATTRIBUTE_DATA *d)
{
    struct stat st, lst;
    if (lstat(path, &lst) != 0) return 0;
    int is_link = S_ISLNK(lst.st_mode);
    if (is_link && stat(path, &st) == 0) fill_attribute_data(path, &st, 1, d);
    else fill_attribute_data(path, &lst, is_link, d);
    return 1;
}

/* One UTF-8 code point forward. */
static const char *next_char(const char *s)
{
    s++;
    while ((*s & 0xC0) == 0x80) s++;
    return s;
}

/* Windows wildcard match, case-insensitive: '*' any run, '?' one character (or none at a dot
 * or at the end of the name). */
static int match_here(const char *p, const char *n)
{
    for (;;) {
        if (!*p) return !*n;
        if (*p == '*') {
            while (*p == '*') p++;
            if (!*p) return 1;
            for (const char *t = n;; t = next_char(t)) {
                if (match_here(p, t)) return 1;
                if (!*t) return 0;
            }
        }
        if (*p == '?') {
            if (!*n || *n == '.') {
                if (match_here(p + 1, n)) return 1;
                if (!*n) return 0;
            }
            p++; n = next_char(n);
            continue;
        }
        if (!*n) return 0;
        unsigned char a = (unsigned char)*p, b = (unsigned char)*n;
        if (a < 128 && b < 128 ? tolower(a) != tolower(b) : a != b) return 0;
        p++; n++;
    }
}

static int wildcard_match(const char *pattern, const char *name)
{
    size_t len = strlen(pattern);
    if (match_here(pattern, name)) return 1;
    /* "x.*" also takes names without an extension ("*.*" takes every name). */
    if (len >= 2 && !strcmp(pattern + len - 2, ".*") && !strchr(name, '.')) {
        char *p = strndup(pattern, len - 2);
        int r = match_here(p, name);
        free(p);
        return r;
    }
    /* A trailing dot asks for names without an extension. */
    if (len >= 1 && pattern[len - 1] == '.' && !strchr(name, '.')) {
        char *p = strndup(pattern, len - 1);
        int r = match_here(p, name);
        free(p);
        return r;
    }
    return 0;
}

/* ------------------------------------------------------------------ kernel32: file search */

typedef struct {
    char *dir;
    char **names;
    size_t count, next;
} find_state;

static int compare_names(const void *a, const void *b)
{
    return strcasecmp(*(char *const *)a, *(char *const *)b);
}

static void fill_find_data(const find_state *f, const char *name, FIND_DATA *out)
{
    char *full = malloc(strlen(f->dir) + strlen(name) + 2);
    sprintf(full, "%s/%s", f->dir, name);
    FILE_ATTRIBUTE_DATA d;
    memset(out, 0, sizeof(FIND_DATA));
    if (stat_entry(full, &d)) memcpy(&out->data, &d, sizeof d);
    free(full);
    snprintf(out->file_name, sizeof out->file_name, "%s", name);
}

static void free_find(find_state *f)
{
    for (size_t i = 0; i < f->count; i++) free(f->names[i]);
    free(f->names);
    free(f->dir);
    free(f);
}

EXPORT HANDLE FindFirstFile(const char *file_name, FIND_DATA *out)
{
    char *path = unix_path(file_name);
    char *slash = strrchr(path, '/');
    const char *pattern;
    find_state *f = calloc(1, sizeof *f);
    if (slash) {
        *slash = 0;
        f->dir = strdup(slash == path ? "/" : path);
        pattern = slash + 1;
    } else {
        f->dir = strdup(".");
        pattern = path;
    }
    if (!*pattern) { free(path); free_find(f); errno = ENOENT; return INVALID_HANDLE; }
    if (!strpbrk(pattern, "*?")) {
        /* A plain name: the entry itself if it exists as spelt. */
        char *full = malloc(strlen(f->dir) + strlen(pattern) + 2);
        sprintf(full, "%s/%s", f->dir, pattern);
        struct stat st;
        int found = lstat(full, &st) == 0;
        free(full);
        if (found) {
            f->names = malloc(sizeof(char *));
            f->names[f->count++] = strdup(pattern);
        }
    }
    if (!f->count) {
        DIR *d = opendir(f->dir);
        if (d) {
            size_t cap = 0;
            struct dirent *e;
            while ((e = readdir(d))) {
                if (!wildcard_match(pattern, e->d_name)) continue;
                if (f->count == cap) {
                    cap = cap ? cap * 2 : 16;
                    f->names = realloc(f->names, cap * sizeof(char *));
                }
                f->names[f->count++] = strdup(e->d_name);
            }
            closedir(d);
            qsort(f->names, f->count, sizeof(char *), compare_names);
        }
    }
    free(path);
    if (!f->count) { free_find(f); errno = ENOENT; return INVALID_HANDLE; }
    fill_find_data(f, f->names[0], out);
    f->next = 1;
    return f;
}

EXPORT BOOL FindNextFile(HANDLE h, FIND_DATA *out)
{
    find_state *f = h;
    if (!f || h == INVALID_HANDLE || f->next >= f->count) return 0;
    fill_find_data(f, f->names[f->next++], out);
    return 1;
}

EXPORT BOOL FindClose(HANDLE h)
{
    if (!h || h == INVALID_HANDLE) return 0;
    free_find(h);
    return 1;
}

EXPORT BOOL GetFileAttributesEx(const char *file_name, int32_t info_level, FILE_ATTRIBUTE_DATA *out)
{
    if (info_level != 0 || !file_name || !*file_name) return 0;
    char *path = unix_path(file_name);
    FILE_ATTRIBUTE_DATA d;
    int ok = !strpbrk(path, "*?") && stat_entry(path, &d);
    free(path);
    if (ok) *out = d;
    return ok;
}

EXPORT BOOL FileTimeToLocalFileTime(const FILETIME *in, FILETIME *out)
{
    uint64_t v = ((uint64_t)in->high << 32) | in->low;
    time_t t = (time_t)(v / 10000000ULL) - 11644473600LL;
    struct tm tm;
    if (!localtime_r(&t, &tm)) return 0;
    v += (int64_t)tm.tm_gmtoff * 10000000LL;
    out->low = (uint32_t)v;
    out->high = (uint32_t)(v >> 32);
    return 1;
}

/* ------------------------------------------------------------------ kernel32: memory, ids */

EXPORT void RtlMoveMemory(void *dest, const void *src, uint32_t length) { memmove(dest, src, length); }
EXPORT void RtlZeroMemory(void *dest, uint32_t length) { memset(dest, 0, length); }
EXPORT DWORD GetCurrentThreadId(void) { return (DWORD)syscall(SYS_gettid); }
EXPORT DWORD GetCurrentProcessId(void) { return (DWORD)getpid(); }

static DWORD execution_state = 0x80000000u; /* ES_CONTINUOUS */
EXPORT DWORD SetThreadExecutionState(DWORD flags)
{
    DWORD previous = execution_state;
    if (flags & 0x80000000u) execution_state = flags;
    return previous;
}

/* ------------------------------------------------------------------ kernel32: modules */

static const char *const stand_in_names[] = {
    "kernel32", "user32", "gdi32", "shell32", "shcore", "ole32", "comctl32", "windowscodecs", NULL
};

static void *self_handle(void)
{
    Dl_info info;
    if (!dladdr((void *)self_handle, &info)) return NULL;
    return dlopen(info.dli_fname, RTLD_NOW | RTLD_NOLOAD);
}

/* The Windows DLLs this library stands in for answer with this library itself. */
static int is_stand_in(const char *path)
{
    const char *base = strrchr(path, '/');
    base = base ? base + 1 : path;
    size_t len = strlen(base);
    if (len > 4 && !strcasecmp(base + len - 4, ".dll")) len -= 4;
    for (int i = 0; stand_in_names[i]; i++)
        if (strlen(stand_in_names[i]) == len && !strncasecmp(base, stand_in_names[i], len)) return 1;
    return 0;
}

EXPORT HANDLE LoadLibrary(const char *file_name)
{
    if (!file_name) return NULL;
    char *path = unix_path(file_name);
    void *h = is_stand_in(path) ? self_handle() : dlopen(path, RTLD_NOW | RTLD_LOCAL);
    free(path);
    return h;
}

EXPORT HANDLE GetModuleHandle(const char *module_name)
{
    if (!module_name) return dlopen(NULL, RTLD_NOW);
    char *path = unix_path(module_name);
    void *h = is_stand_in(path) ? self_handle() : dlopen(path, RTLD_NOW | RTLD_NOLOAD);
    free(path);
    return h;
}

EXPORT void *GetProcAddress(HANDLE module, const char *proc_name)
{
    if (!module || !proc_name) return NULL;
    return dlsym(module, proc_name);
}

EXPORT BOOL FreeLibrary(HANDLE module)
{
    return module && dlclose(module) == 0;
}

/* ------------------------------------------------------------------ shell32: file operations */

typedef struct {
    void *hwnd;
    uint32_t func;
    const uint16_t *from;
    const uint16_t *to;
    uint16_t flags;
    BOOL aborted;
    void *name_mappings;
    const uint16_t *progress_title;
} SHFILEOPSTRUCTW;

#define FO_MOVE 1
#define FO_COPY 2
#define FO_DELETE 3
#define FO_RENAME 4
#define FOF_MULTIDESTFILES 0x1

static char *utf16_to_utf8(const uint16_t *s, size_t n)
{
    char *out = malloc(n * 3 + 1), *o = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = (char)c;
        else if (c < 0x800) { *o++ = (char)(0xC0 | c >> 6); *o++ = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { *o++ = (char)(0xE0 | c >> 12); *o++ = (char)(0x80 | ((c >> 6) & 0x3F)); *o++ = (char)(0x80 | (c & 0x3F)); }
        else { *o++ = (char)(0xF0 | c >> 18); *o++ = (char)(0x80 | ((c >> 12) & 0x3F)); *o++ = (char)(0x80 | ((c >> 6) & 0x3F)); *o++ = (char)(0x80 | (c & 0x3F)); }
    }
    *o = 0;
    for (char *c = out; *c; c++)
        if (*c == '\\') *c = '/';
    return out;
}

/* Splits a double-NUL terminated UTF-16 list into UTF-8 paths. */
static char **split_list(const uint16_t *list, size_t *count)
{
    char **out = NULL;
    *count = 0;
    if (!list) return NULL;
    while (*list) {
        size_t n = 0;
        while (list[n]) n++;
        out = realloc(out, (*count + 1) * sizeof(char *));
        out[(*count)++] = utf16_to_utf8(list, n);
        list += n + 1;
    }
    return out;
}

static void free_list(char **l, size_t n)
{
    for (size_t i = 0; i < n; i++) free(l[i]);
    free(l);
}

static int make_parents(const char *path)
{
    char *p = strdup(path);
    for (char *s = p + 1; *s; s++) {
        if (*s != '/') continue;
        *s = 0;
        if (mkdir(p, 0777) != 0 && errno != EEXIST) { free(p); return -1; }
        *s = '/';
    }
    free(p);
    return 0;
}

static int copy_tree(const char *src, const char *dst)
{
    struct stat st;
    if (stat(src, &st) != 0) return -1;
    if (S_ISDIR(st.st_mode)) {
        if (mkdir(dst, st.st_mode & 07777) != 0 && errno != EEXIST) return -1;
        DIR *d = opendir(src);
        if (!d) return -1;
        struct dirent *e;
        int r = 0;
        while (!r && (e = readdir(d))) {
            if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
            char *s = malloc(strlen(src) + strlen(e->d_name) + 2), *t = malloc(strlen(dst) + strlen(e->d_name) + 2);
            sprintf(s, "%s/%s", src, e->d_name);
            sprintf(t, "%s/%s", dst, e->d_name);
            r = copy_tree(s, t);
            free(s); free(t);
        }
        closedir(d);
        return r;
    }
    int in = open(src, O_RDONLY);
    if (in < 0) return -1;
    int out = open(dst, O_WRONLY | O_CREAT | O_TRUNC, st.st_mode & 07777);
    if (out < 0) { close(in); return -1; }
    char buf[65536];
    ssize_t n;
    int r = 0;
    while ((n = read(in, buf, sizeof buf)) > 0)
        if (write(out, buf, (size_t)n) != n) { r = -1; break; }
    if (n < 0) r = -1;
    /* A Windows copy keeps the last write time. */
    struct timespec times[2] = { st.st_atim, st.st_mtim };
    futimens(out, times);
    close(in);
    close(out);
    return r;
}

static int remove_tree(const char *path)
{
    struct stat st;
    if (lstat(path, &st) != 0) return -1;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(path);
        if (!d) return -1;
        struct dirent *e;
        while ((e = readdir(d))) {
            if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
            char *s = malloc(strlen(path) + strlen(e->d_name) + 2);
            sprintf(s, "%s/%s", path, e->d_name);
            remove_tree(s);
            free(s);
        }
        closedir(d);
        return rmdir(path);
    }
    return unlink(path);
}

static int move_one(const char *src, const char *dst)
{
    if (rename(src, dst) == 0) return 0;
    if (errno != EXDEV) return -1;
    if (copy_tree(src, dst) != 0) return -1;
    return remove_tree(src);
}

/* The destination of source i: its own entry with FOF_MULTIDESTFILES, else inside the one
 * destination folder (or the one destination name for a single source). */
static char *destination_for(char **to, size_t to_count, size_t i, const char *src, int multi, size_t from_count)
{
    if (multi && i < to_count) return strdup(to[i]);
    if (!to_count) return NULL;
    struct stat st;
    if (from_count > 1 || (stat(to[0], &st) == 0 && S_ISDIR(st.st_mode))) {
        const char *base = strrchr(src, '/');
        base = base ? base + 1 : src;
        char *d = malloc(strlen(to[0]) + strlen(base) + 2);
        sprintf(d, "%s/%s", to[0], base);
        return d;
    }
    return strdup(to[0]);
}

static int file_operation(SHFILEOPSTRUCTW *op)
{
    if (!op) return 0x57; /* ERROR_INVALID_PARAMETER */
    size_t from_count, to_count;
    char **from = split_list(op->from, &from_count);
    char **to = split_list(op->to, &to_count);
    int result = from_count ? 0 : 0x7C; /* DE_INVALIDFILES */
    int multi = (op->flags & FOF_MULTIDESTFILES) != 0;
    for (size_t i = 0; i < from_count && !result; i++) {
        struct stat st;
        if (lstat(from[i], &st) != 0) { result = 0x7C; break; }
        if (op->func == FO_DELETE) {
            if (remove_tree(from[i]) != 0) result = 0x78; /* DE_ACCESSDENIEDSRC */
            continue;
        }
        char *dst = destination_for(to, to_count, i, from[i], multi, from_count);
        if (!dst) { result = 0x7C; break; }
        make_parents(dst);
        int r;
        switch (op->func) {
        case FO_MOVE: case FO_RENAME: r = move_one(from[i], dst); break;
        case FO_COPY: r = copy_tree(from[i], dst); break;
        default: r = -1;
        }
        if (r != 0) result = 0x75; /* DE_OPCANCELLED stands for any failure */
        free(dst);
    }
    free_list(from, from_count);
    free_list(to, to_count);
    op->aborted = 0;
    return result;
}

EXPORT int SHFileOperation(SHFILEOPSTRUCTW *op) { return file_operation(op); }
EXPORT int SHFileOperationW(SHFILEOPSTRUCTW *op) { return file_operation(op); }

/* ------------------------------------------------------------------ X11 painting */

static pthread_mutex_t x_lock = PTHREAD_MUTEX_INITIALIZER;
static Display *x_display;
static int x_tried;
static int (*previous_error_handler)(Display *, XErrorEvent *);

/* Errors on this library's own connection (a window already gone) are ignored; errors on
 * other connections go on to whoever handled them before. */
static int error_handler(Display *d, XErrorEvent *e)
{
    if (d == x_display) return 0;
    return previous_error_handler ? previous_error_handler(d, e) : 0;
}

static Display *display(void)
{
    if (!x_tried) {
        x_tried = 1;
        x_display = XOpenDisplay(NULL);
        if (x_display) previous_error_handler = XSetErrorHandler(error_handler);
    }
    return x_display;
}

#define DC_MAGIC 0x44435354u
typedef struct gdi_object {
    uint32_t magic;
    int kind; /* 1 window DC, 2 memory DC, 3 brush, 4 paint DC (BeginPaint) */
    Window window;
    uint32_t color;
    struct gdi_object *next;
} gdi_object;

static gdi_object *objects;

static gdi_object *new_object(int kind, Window w)
{
    gdi_object *o = calloc(1, sizeof *o);
    o->magic = DC_MAGIC;
    o->kind = kind;
    o->window = w;
    pthread_mutex_lock(&x_lock);
    o->next = objects;
    objects = o;
    pthread_mutex_unlock(&x_lock);
    return o;
}

/* Looks the handle up among this library's objects; unknown handles give NULL. */
static gdi_object *find_object(void *h, int remove)
{
    gdi_object *found = NULL;
    pthread_mutex_lock(&x_lock);
    for (gdi_object **p = &objects; *p; p = &(*p)->next) {
        if (*p == h) {
            found = *p;
            if (remove) *p = found->next;
            break;
        }
    }
    pthread_mutex_unlock(&x_lock);
    return found;
}

static int release_object(void *h, int kind_a, int kind_b)
{
    gdi_object *o = find_object(h, 0);
    if (!o || (o->kind != kind_a && o->kind != kind_b)) return 0;
    find_object(h, 1);
    free(o);
    return 1;
}

typedef struct { int32_t left, top, right, bottom; } RECT;

/* Pack 4 as the VB structure declares it: 68 bytes on 64-bit. */
#pragma pack(push, 4)
typedef struct {
    void *hdc;
    BOOL erase;
    RECT paint;
    BOOL restore, inc_update;
    uint8_t reserved[32];
} PAINTSTRUCT;
#pragma pack(pop)

typedef struct {
    int32_t size, width, height;
    int16_t planes, bit_count;
    int32_t compression, size_image, x_ppm, y_ppm, clr_used, clr_important;
} BITMAPINFOHEADER;

EXPORT void *GetDC(HANDLE hwnd) { return new_object(1, (Window)(uintptr_t)hwnd); }
EXPORT void *GetWindowDC(HANDLE hwnd) { return new_object(1, (Window)(uintptr_t)hwnd); }
EXPORT int32_t ReleaseDC(HANDLE hwnd, void *hdc) { (void)hwnd; return release_object(hdc, 1, 1); }

/* Under Mono the update region of a window lives in System.Windows.Forms (XplatUI): the
 * window's own BeginPaint / EndPaint there (PaintEventStart / PaintEventEnd) validate it, as
 * BeginPaint / EndPaint do on Windows. Without that Mono sends WM_PAINT again and again. They
 * are reached through Mono's embedding API, which the mono process exports. */
typedef struct { int32_t msg; intptr_t hwnd, lparam, wparam, result; } mono_message;
typedef struct { gdi_object object; mono_message message; } paint_dc;

static void *mono_paint_start, *mono_paint_end;
static int mono_paint_tried;

static void mono_resolve_paint(void)
{
    if (mono_paint_tried) return;
    mono_paint_tried = 1;
    void *(*image_loaded)(const char *) = (void *(*)(const char *))dlsym(RTLD_DEFAULT, "mono_image_loaded");
    void *(*class_from_name)(void *, const char *, const char *) = (void *(*)(void *, const char *, const char *))dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*method_from_name)(void *, const char *, int) = (void *(*)(void *, const char *, int))dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    if (!image_loaded || !class_from_name || !method_from_name) return;
    void *image = image_loaded("System.Windows.Forms");
    void *xplatui = image ? class_from_name(image, "System.Windows.Forms", "XplatUI") : NULL;
    if (!xplatui) return;
    mono_paint_start = method_from_name(xplatui, "PaintEventStart", 3);
    mono_paint_end = method_from_name(xplatui, "PaintEventEnd", 3);
}

static void mono_paint_event(void *method, paint_dc *dc)
{
    void *(*runtime_invoke)(void *, void *, void **, void **) = (void *(*)(void *, void *, void **, void **))dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    if (!method || !runtime_invoke) return;
    intptr_t handle = dc->message.hwnd;
    uint8_t client = 1;
    void *args[3] = { &dc->message, &handle, &client };
    void *exception = NULL;
    runtime_invoke(method, NULL, args, &exception);
}

EXPORT void *BeginPaint(HANDLE hwnd, PAINTSTRUCT *ps)
{
    paint_dc *dc = calloc(1, sizeof *dc);
    dc->object.magic = DC_MAGIC;
    dc->object.kind = 4;
    dc->object.window = (Window)(uintptr_t)hwnd;
    dc->message.msg = 15; /* WM_PAINT */
    dc->message.hwnd = (intptr_t)hwnd;
    pthread_mutex_lock(&x_lock);
    dc->object.next = objects;
    objects = &dc->object;
    pthread_mutex_unlock(&x_lock);
    memset(ps, 0, sizeof *ps);
    ps->hdc = dc;
    mono_resolve_paint();
    mono_paint_event(mono_paint_start, dc);
    pthread_mutex_lock(&x_lock);
    Display *d = display();
    XWindowAttributes a;
    if (d && hwnd && XGetWindowAttributes(d, dc->object.window, &a)) {
        ps->paint.right = a.width;
        ps->paint.bottom = a.height;
    }
    pthread_mutex_unlock(&x_lock);
    return dc;
}

EXPORT BOOL EndPaint(HANDLE hwnd, PAINTSTRUCT *ps)
{
    (void)hwnd;
    gdi_object *dc = ps ? find_object(ps->hdc, 0) : NULL;
    if (!dc || dc->kind != 4) return 1;
    mono_paint_event(mono_paint_end, (paint_dc *)dc);
    release_object(dc, 4, 4);
    return 1;
}

static int mask_shift(unsigned long mask)
{
    int s = 0;
    if (!mask) return 0;
    while (!(mask & 1)) { mask >>= 1; s++; }
    return s;
}

static int mask_bits(unsigned long mask)
{
    int n = 0;
    for (; mask; mask >>= 1) n += (int)(mask & 1);
    return n;
}

static unsigned long to_pixel(const Visual *v, unsigned r, unsigned g, unsigned b)
{
    int rs = mask_shift(v->red_mask), gs = mask_shift(v->green_mask), bs = mask_shift(v->blue_mask);
    int rb = mask_bits(v->red_mask), gb = mask_bits(v->green_mask), bb = mask_bits(v->blue_mask);
    return ((unsigned long)(r >> (8 - rb)) << rs) | ((unsigned long)(g >> (8 - gb)) << gs) | ((unsigned long)(b >> (8 - bb)) << bs);
}

/* Copies the DIB rows (24 or 32 bits, top-down for a negative height) into the window of the
 * device context, so the picture shows on screen. Returns the number of scan lines drawn. */
EXPORT int32_t SetDIBitsToDevice(void *hdc, int32_t x_dest, int32_t y_dest, int32_t width, int32_t height,
                                 int32_t x_src, int32_t y_src, int32_t start_scan, int32_t lines,
                                 const uint8_t *bits, const BITMAPINFOHEADER *info, uint32_t usage)
{
    (void)usage;
    gdi_object *dc = find_object(hdc, 0);
    if (!dc || (dc->kind != 1 && dc->kind != 4) || !bits || !info || info->compression != 0) return 0;
    int bpp = info->bit_count;
    if (bpp != 24 && bpp != 32) return 0;
    int32_t bw = info->width, bh = info->height < 0 ? -info->height : info->height;
    int top_down = info->height < 0;
    size_t stride = (size_t)(((bw * bpp) + 31) / 32) * 4;
    if (x_src < 0 || y_src < 0 || width <= 0 || height <= 0) return 0;
    if (x_src + width > bw) width = bw - x_src;
    if (y_src + height > bh) height = bh - y_src;
    if (width <= 0 || height <= 0) return 0;
    int drawn = 0;
    pthread_mutex_lock(&x_lock);
    Display *d = display();
    XWindowAttributes a;
    if (d && XGetWindowAttributes(d, dc->window, &a) && a.visual->class == TrueColor) {
        XImage *img = XCreateImage(d, a.visual, (unsigned)a.depth, ZPixmap, 0, NULL, (unsigned)width, (unsigned)height, 32, 0);
        if (img) {
            img->data = malloc((size_t)img->bytes_per_line * (size_t)height);
            for (int32_t y = 0; y < height; y++) {
                int32_t row = y_src + y; /* row counted from the top of the picture */
                int32_t dib_row = top_down ? row : bh - 1 - row;
                int32_t in_bits = dib_row - start_scan;
                if (in_bits < 0 || in_bits >= lines) {
                    for (int32_t x = 0; x < width; x++) XPutPixel(img, x, y, 0);
                    continue;
                }
                const uint8_t *p = bits + (size_t)in_bits * stride + (size_t)x_src * (size_t)(bpp / 8);
                for (int32_t x = 0; x < width; x++, p += bpp / 8)
                    XPutPixel(img, x, y, to_pixel(a.visual, p[2], p[1], p[0]));
            }
            GC gc = XCreateGC(d, dc->window, 0, NULL);
            XPutImage(d, dc->window, gc, img, 0, 0, x_dest, y_dest, (unsigned)width, (unsigned)height);
            XFreeGC(d, gc);
            XSync(d, False);
            XDestroyImage(img);
            drawn = height;
        }
    }
    pthread_mutex_unlock(&x_lock);
    return drawn;
}

typedef struct { int32_t x, y; } POINT;

EXPORT BOOL GetCursorPos(POINT *p)
{
    p->x = p->y = 0;
    pthread_mutex_lock(&x_lock);
    Display *d = display();
    if (d) {
        Window root, child;
        int rx, ry, wx, wy;
        unsigned mask;
        if (XQueryPointer(d, DefaultRootWindow(d), &root, &child, &rx, &ry, &wx, &wy, &mask)) {
            p->x = rx;
            p->y = ry;
        }
    }
    pthread_mutex_unlock(&x_lock);
    return 1;
}

/* ------------------------------------------------------------------ gdi32: plain objects */

EXPORT void *CreateSolidBrush(uint32_t color) { gdi_object *o = new_object(3, 0); o->color = color; return o; }
EXPORT void *CreatePatternBrush(void *bitmap) { (void)bitmap; return new_object(3, 0); }
EXPORT void *CreateCompatibleDC(void *hdc) { (void)hdc; return new_object(2, 0); }
/* The VB declaration passes the handle as a 32-bit Integer, so only such handles are found. */
EXPORT BOOL DeleteDC(int32_t hdc) { return release_object((void *)(intptr_t)hdc, 2, 2); }
EXPORT BOOL DeleteObject(void *h) { return release_object(h, 3, 3); }
EXPORT void *SelectObject(void *hdc, void *h) { (void)hdc; (void)h; return NULL; }
EXPORT int32_t GetObject(void *h, int32_t size, void *out) { (void)h; (void)size; (void)out; return 0; }
EXPORT BOOL BitBlt(void *d, int32_t x, int32_t y, int32_t w, int32_t h, void *s, int32_t xs, int32_t ys, int32_t rop)
{ (void)d; (void)x; (void)y; (void)w; (void)h; (void)s; (void)xs; (void)ys; (void)rop; return 0; }
EXPORT BOOL GdiAlphaBlend(void *d, int32_t x, int32_t y, int32_t w, int32_t h, void *s, int32_t xs, int32_t ys, int32_t ws, int32_t hs, uint32_t blend)
{ (void)d; (void)x; (void)y; (void)w; (void)h; (void)s; (void)xs; (void)ys; (void)ws; (void)hs; (void)blend; return 0; }
EXPORT void *CreateDIBitmap(void *hdc, const void *header, uint32_t init, const void *bits, const void *info, uint32_t usage)
{ (void)hdc; (void)header; (void)init; (void)bits; (void)info; (void)usage; return NULL; }
EXPORT void *CreateDIBSection(void *hdc, const void *info, int32_t usage, void *bits, int32_t section, int32_t offset)
{ (void)hdc; (void)info; (void)usage; (void)bits; (void)section; (void)offset; return NULL; }
EXPORT int32_t FillRect(void *hdc, const RECT *r, void *brush) { (void)hdc; (void)r; (void)brush; return 0; }
/* LOGPIXELSX / LOGPIXELSY answer 96 dpi. */
EXPORT int32_t GetDeviceCaps(void *hdc, int32_t index) { (void)hdc; return index == 88 || index == 90 ? 96 : 0; }

/* ------------------------------------------------------------------ user32: plain */

EXPORT BOOL OpenIcon(HANDLE hwnd) { (void)hwnd; return 1; }
EXPORT intptr_t EnableNonClientDpiScaling(HANDLE hwnd) { (void)hwnd; return 1; }
EXPORT int32_t GetClassLong(HANDLE hwnd, int32_t index) { (void)hwnd; (void)index; return 0; }
EXPORT int32_t SetClassLong(HANDLE hwnd, int32_t index, int32_t value) { (void)hwnd; (void)index; (void)value; return 0; }

typedef LRESULT (*wndproc)(HANDLE, uint32_t, uintptr_t, intptr_t);
EXPORT LRESULT CallWindowProc(void *previous, HANDLE hwnd, uint32_t msg, uintptr_t wparam, intptr_t lparam)
{
    return previous ? ((wndproc)previous)(hwnd, msg, wparam, lparam) : 0;
}
EXPORT LRESULT DefWindowProc(HANDLE hwnd, uint32_t msg, uintptr_t wparam, intptr_t lparam)
{ (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 0; }

EXPORT BOOL ReleaseCapture(void) { return 1; }
EXPORT HANDLE SetCapture(HANDLE hwnd) { (void)hwnd; return NULL; }
EXPORT HANDLE GetFocus(void) { return NULL; }
EXPORT HANDLE SetFocus(HANDLE hwnd) { (void)hwnd; return NULL; }
EXPORT LRESULT SendMessage(HANDLE hwnd, uint32_t msg, uintptr_t wparam, intptr_t lparam)
{ (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 0; }
EXPORT LRESULT SendMessageA(HANDLE hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam)
{ (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 0; }
EXPORT BOOL GetClientRect(HANDLE hwnd, RECT r) { (void)hwnd; (void)r; return 0; }
EXPORT BOOL InvalidateRect(HANDLE hwnd, RECT r, BOOL erase) { (void)hwnd; (void)r; (void)erase; return 1; }
EXPORT BOOL UpdateWindow(HANDLE hwnd) { (void)hwnd; return 1; }
EXPORT uintptr_t GetMessageExtraInfo(void) { return 0; }
EXPORT BOOL GetWindowFeedbackSetting(HANDLE h, int32_t f, int32_t flags, uint32_t size, void *config)
{ (void)h; (void)f; (void)flags; (void)size; (void)config; return 0; }
EXPORT BOOL SetWindowFeedbackSetting(HANDLE h, int32_t f, int32_t flags, uint32_t size, void *config)
{ (void)h; (void)f; (void)flags; (void)size; (void)config; return 0; }
/* No icons or images to load. */
EXPORT HANDLE LoadImage(HANDLE inst, const char *name, uint32_t type, int32_t cx, int32_t cy, uint32_t load)
{ (void)inst; (void)name; (void)type; (void)cx; (void)cy; (void)load; return NULL; }
EXPORT BOOL DestroyIcon(HANDLE icon) { (void)icon; return 1; }
EXPORT BOOL GetWindowPlacement(HANDLE hwnd, void *placement) { (void)hwnd; (void)placement; return 0; }
EXPORT BOOL SetWindowPlacement(HANDLE hwnd, const void *placement) { (void)hwnd; (void)placement; return 0; }

EXPORT BOOL PostMessage(HANDLE hwnd, uint32_t msg, uintptr_t wparam, intptr_t lparam)
{ (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 1; }
/* No other program's windows to find. */
EXPORT HANDLE FindWindowEx(HANDLE parent, HANDLE child_after, const char *class_name, const char *window_name)
{ (void)parent; (void)child_after; (void)class_name; (void)window_name; return NULL; }
EXPORT BOOL SetForegroundWindow(HANDLE hwnd) { (void)hwnd; return 1; }
EXPORT HANDLE GetDesktopWindow(void)
{
    pthread_mutex_lock(&x_lock);
    Display *d = display();
    HANDLE root = d ? (HANDLE)(uintptr_t)DefaultRootWindow(d) : NULL;
    pthread_mutex_unlock(&x_lock);
    return root;
}
/* Every window answers as its own top-level window. */
EXPORT HANDLE GetAncestor(HANDLE hwnd, uint32_t flags) { (void)flags; return hwnd; }
EXPORT BOOL SetWindowPos(HANDLE hwnd, HANDLE after, int32_t x, int32_t y, int32_t cx, int32_t cy, uint32_t flags)
{ (void)hwnd; (void)after; (void)x; (void)y; (void)cx; (void)cy; (void)flags; return 1; }
EXPORT BOOL ShowWindow(HANDLE hwnd, int32_t command) { (void)hwnd; (void)command; return 1; }
/* Window longs are not kept, but for the window procedure (GWL_WNDPROC): every window starts with
 * DefWindowProc, and setting one answers the procedure it replaces, as a subclassing caller
 * expects. Mono's windows take no messages through it. Other longs read 0 and report 0. */
#define GWL_WNDPROC (-4)
static struct { HANDLE hwnd; intptr_t proc; } window_procs[256];
static pthread_mutex_t window_procs_lock = PTHREAD_MUTEX_INITIALIZER;
static intptr_t replace_window_proc(HANDLE hwnd, intptr_t value)
{
    intptr_t previous = (intptr_t)DefWindowProc;
    int i, free_slot = -1;
    pthread_mutex_lock(&window_procs_lock);
    for (i = 0; i < 256; i++) {
        if (window_procs[i].hwnd == hwnd) break;
        if (!window_procs[i].hwnd && free_slot < 0) free_slot = i;
    }
    if (i == 256) i = free_slot;
    if (i >= 0) {
        if (window_procs[i].hwnd == hwnd) previous = window_procs[i].proc;
        window_procs[i].hwnd = value == (intptr_t)DefWindowProc ? NULL : hwnd;
        window_procs[i].proc = value;
    }
    pthread_mutex_unlock(&window_procs_lock);
    return previous;
}
EXPORT int32_t GetWindowLong(HANDLE hwnd, int32_t index) { (void)hwnd; (void)index; return 0; }
EXPORT int32_t SetWindowLong(HANDLE hwnd, int32_t index, int32_t value)
{ return index == GWL_WNDPROC ? (int32_t)replace_window_proc(hwnd, value) : 0; }
EXPORT intptr_t SetWindowLongPtr(HANDLE hwnd, int32_t index, intptr_t value)
{ return index == GWL_WNDPROC ? replace_window_proc(hwnd, value) : 0; }
/* SPI_GETMENUSHOWDELAY answers the Windows default of 400 ms; other queries fail. */
EXPORT BOOL SystemParametersInfo(uint32_t action, uint32_t param, int32_t *value, uint32_t win_ini)
{
    (void)param; (void)win_ini;
    if (action == 0x6A && value) { *value = 400; return 1; }
    return 0;
}

/* One monitor at 96 dpi; the process is DPI unaware. */
EXPORT HANDLE MonitorFromWindow(HANDLE hwnd, uint32_t flags) { (void)hwnd; (void)flags; return (HANDLE)1; }
EXPORT HANDLE MonitorFromRect(const RECT *r, uint32_t flags) { (void)r; (void)flags; return (HANDLE)1; }
EXPORT HRESULT GetDpiForMonitor(HANDLE monitor, int32_t type, uint32_t *x, uint32_t *y)
{ (void)monitor; (void)type; if (x) *x = 96; if (y) *y = 96; return S_OK; }
EXPORT HRESULT GetProcessDpiAwareness(HANDLE process, int32_t *value) { (void)process; if (value) *value = 0; return S_OK; }

/* Touch and gestures are not available. */
EXPORT BOOL RegisterTouchWindow(HANDLE hwnd, uint32_t flags) { (void)hwnd; (void)flags; return 0; }
EXPORT BOOL UnregisterTouchWindow(HANDLE hwnd) { (void)hwnd; return 0; }
EXPORT BOOL SetGestureConfig(HANDLE hwnd, int32_t reserved, int32_t count, const void *config, int32_t size)
{ (void)hwnd; (void)reserved; (void)count; (void)config; (void)size; return 0; }
EXPORT BOOL GetGestureInfo(HANDLE info, void *out) { (void)info; (void)out; return 0; }
EXPORT BOOL CloseGestureInfoHandle(HANDLE info) { (void)info; return 0; }
EXPORT BOOL GetTouchInputInfo(HANDLE input, int32_t count, void *out, int32_t size) { (void)input; (void)count; (void)out; (void)size; return 0; }
EXPORT BOOL CloseTouchInputHandle(HANDLE input) { (void)input; return 0; }
EXPORT BOOL GetPointerType(int32_t id, int32_t *type) { (void)id; if (type) *type = 0; return 0; }
EXPORT BOOL GetPointerTouchInfo(int32_t id, void *info) { (void)id; (void)info; return 0; }

/* The message loop of the COM server: no messages, so GetMessage reports WM_QUIT at once. */
EXPORT BOOL GetMessage(void *msg, HANDLE hwnd, uint32_t min, uint32_t max)
{ (void)msg; (void)hwnd; (void)min; (void)max; return 0; }
EXPORT BOOL TranslateMessage(const void *msg) { (void)msg; return 0; }
EXPORT LRESULT DispatchMessage(const void *msg) { (void)msg; return 0; }
EXPORT BOOL PostThreadMessage(intptr_t thread, uint32_t msg, uintptr_t wparam, intptr_t lparam)
{ (void)thread; (void)msg; (void)wparam; (void)lparam; return 1; }

/* ------------------------------------------------------------------ shell32 / comctl32: plain */

/* No file associations to open anything with: SE_ERR_NOASSOC. */
EXPORT intptr_t ShellExecute(HANDLE hwnd, const char *operation, const char *file, const char *parameters, const char *directory, int32_t show)
{ (void)hwnd; (void)operation; (void)file; (void)parameters; (void)directory; (void)show; return 31; }

EXPORT void SHChangeNotify(int32_t event, uint32_t flags, void *item1, void *item2)
{ (void)event; (void)flags; (void)item1; (void)item2; }
EXPORT HRESULT SHGetSpecialFolderLocation(int32_t owner, int32_t folder, int32_t *pidl)
{ (void)owner; (void)folder; if (pidl) *pidl = 0; return E_NOTIMPL; }
EXPORT uintptr_t SHGetFileInfo(const void *path, int32_t attributes, void *info, int32_t size, int32_t flags)
{ (void)path; (void)attributes; (void)info; (void)size; (void)flags; return 0; }
EXPORT HRESULT SHGetImageList(int32_t list, const void *riid, void **out)
{ (void)list; (void)riid; if (out) *out = NULL; return E_NOTIMPL; }
EXPORT int32_t ImageList_GetIcon(void *list, int32_t i, int32_t flags) { (void)list; (void)i; (void)flags; return 0; }

/* ------------------------------------------------------------------ ole32: COM registration */

static uint32_t next_cookie;
EXPORT HRESULT CoInitializeEx(void *reserved, uint32_t mode) { (void)reserved; (void)mode; return S_OK; }
EXPORT void CoUninitialize(void) { }
EXPORT HRESULT CoRegisterClassObject(const void *clsid, void *unknown, uint32_t context, uint32_t flags, uint32_t *cookie)
{
    (void)clsid; (void)unknown; (void)context; (void)flags;
    if (cookie) *cookie = __atomic_add_fetch(&next_cookie, 1, __ATOMIC_SEQ_CST);
    return S_OK;
}
EXPORT HRESULT CoRevokeClassObject(uint32_t cookie) { (void)cookie; return S_OK; }
EXPORT HRESULT CoResumeClassObjects(void) { return S_OK; }
EXPORT HRESULT CoSuspendClassObjects(void) { return S_OK; }

/* ------------------------------------------------------------------ windowscodecs / wpfgfx: fail */

EXPORT HRESULT WICCreateImagingFactory_Proxy(uint32_t version, void **factory)
{ (void)version; if (factory) *factory = NULL; return E_NOTIMPL; }
EXPORT HRESULT IWICImagingFactory_CreateBitmapScaler_Proxy(void *f, void **out) { (void)f; if (out) *out = NULL; return E_NOTIMPL; }
EXPORT HRESULT IWICImagingFactory_CreateBitmapFlipRotator_Proxy(void *f, void **out) { (void)f; if (out) *out = NULL; return E_NOTIMPL; }
EXPORT HRESULT IWICImagingFactory_CreateFormatConverter_Proxy(void *f, void **out) { (void)f; if (out) *out = NULL; return E_NOTIMPL; }
EXPORT HRESULT IWICImagingFactory_CreateBitmapFromSource_Proxy(void *f, void *source, int32_t options, void **out)
{ (void)f; (void)source; (void)options; if (out) *out = NULL; return E_NOTIMPL; }
EXPORT HRESULT IWICBitmapFlipRotator_Initialize_Proxy(void *r, void *source, int32_t options)
{ (void)r; (void)source; (void)options; return E_NOTIMPL; }
EXPORT HRESULT IWICBitmapScaler_Initialize_Proxy(void *s, void *source, uint32_t w, uint32_t h, uint32_t mode)
{ (void)s; (void)source; (void)w; (void)h; (void)mode; return E_NOTIMPL; }
EXPORT HRESULT IWICFormatConverter_Initialize_Proxy(void *c, void *source, const void *format, int32_t dither, void *palette, double alpha, int32_t translate)
{ (void)c; (void)source; (void)format; (void)dither; (void)palette; (void)alpha; (void)translate; return E_NOTIMPL; }
EXPORT HRESULT MILCreateFactory(void **factory, uint32_t version) { (void)version; if (factory) *factory = NULL; return E_NOTIMPL; }
EXPORT int32_t MILRelease(void *unknown) { (void)unknown; return 0; }
