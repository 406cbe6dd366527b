/*
 * Stand-in for the Windows user32/kernel32 functions the project calls (libwinapi.so, also
 * copied as libkernel32.so): built by stubs/winapi/winapi.targets, reached from Mono through
 * the dllmap in the program's .exe.config and from .NET on Linux as lib<name>.so beside the app.
 *
 * Windows: there is no Windows window manager here. The CBT hook of CenteredMessageBox is
 * registered but never called, because it can't see Mono's windows, so the message box is not
 * moved; GetWindowRect finds no window; ShowWindow and MoveWindow have nothing to act on;
 * GetWindowLong/SetWindowLong keep the values set per window and index.
 *
 * Profile strings: GetPrivateProfileString and WritePrivateProfileString work on the INI file
 * as Windows does: sections and keys match ignoring case and surrounding blanks, values are
 * trimmed and lose enclosing quotes, the default comes back when the file or key is missing,
 * file and section are created on write, and a NULL string deletes the key. Reading and writing
 * need a section and a key: the callers always name both, so the lists of names Windows gives for
 * NULL and the deleting of a whole section are not served. '\' is accepted as a path separator;
 * a relative name is taken from the current directory (Windows would look in its own folder).
 * Strings are UTF-8; new lines end in CRLF, other lines are kept as they are.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <stdio.h>
#include <locale.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <sys/syscall.h>
#include <unistd.h>
#include <wctype.h>

typedef int BOOL;
typedef void *HWND;
typedef void *HHOOK;
typedef intptr_t LRESULT;
typedef struct { int32_t left, top, right, bottom; } RECT;

/* ---------------------------------------------------------------- kernel32: threads */

uint32_t GetCurrentThreadId(void)
{
    return (uint32_t)syscall(SYS_gettid);
}

/* ---------------------------------------------------------------- user32: hooks and windows */

#define MAX_HOOKS 16
static HHOOK hooks[MAX_HOOKS];
static uintptr_t next_hook = 1;

HHOOK SetWindowsHookEx(int idHook, void *lpfn, void *hMod, uint32_t dwThreadId)
{
    (void)idHook; (void)hMod; (void)dwThreadId;
    if (!lpfn) return NULL;
    for (int i = 0; i < MAX_HOOKS; i++)
        if (!hooks[i]) return hooks[i] = (HHOOK)next_hook++;
    return NULL;
}

BOOL UnhookWindowsHookEx(HHOOK hhk)
{
    for (int i = 0; i < MAX_HOOKS; i++)
        if (hhk && hooks[i] == hhk) { hooks[i] = NULL; return 1; }
    return 0;
}

LRESULT CallNextHookEx(HHOOK hhk, int nCode, intptr_t wParam, intptr_t lParam)
{
    (void)hhk; (void)nCode; (void)wParam; (void)lParam;
    return 0; /* no further hook in the chain */
}

BOOL GetWindowRect(HWND hWnd, RECT *rect)
{
    (void)hWnd;
    if (rect) memset(rect, 0, sizeof *rect);
    return 0; /* no such window */
}

BOOL MoveWindow(HWND hWnd, int x, int y, int w, int h, BOOL repaint)
{
    (void)hWnd; (void)x; (void)y; (void)w; (void)h; (void)repaint;
    return 0;
}

BOOL ShowWindow(HWND hWnd, int nCmdShow)
{
    (void)hWnd; (void)nCmdShow;
    return 0; /* "was not visible before" */
}

#define MAX_LONGS 64
static struct { HWND hwnd; int index; int32_t value; } longs[MAX_LONGS];

int32_t GetWindowLong(HWND hWnd, int nIndex)
{
    for (int i = 0; i < MAX_LONGS; i++)
        if (longs[i].hwnd == hWnd && longs[i].index == nIndex) return longs[i].value;
    return 0;
}

int32_t SetWindowLong(HWND hWnd, int nIndex, int32_t dwNewLong)
{
    int free_slot = -1;
    for (int i = 0; i < MAX_LONGS; i++) {
        if (longs[i].hwnd == hWnd && longs[i].index == nIndex) {
            int32_t old = longs[i].value;
            longs[i].value = dwNewLong;
            return old;
        }
        if (!longs[i].hwnd && free_slot < 0) free_slot = i;
    }
    if (hWnd && free_slot >= 0) {
        longs[free_slot].hwnd = hWnd;
        longs[free_slot].index = nIndex;
        longs[free_slot].value = dwNewLong;
    }
    return 0;
}

/* ---------------------------------------------------------------- kernel32: profile strings */

static int is_blank(char c) { return c == ' ' || c == '\t' || c == '\r' || c == '\n'; }

/* Next code point of UTF-8 text s (length n); advances *i. */
static uint32_t next_cp(const char *s, size_t n, size_t *i)
{
    const unsigned char *p = (const unsigned char *)s + *i;
    size_t left = n - *i;
    uint32_t c = p[0];
    size_t len = c < 0x80 ? 1 : c >= 0xF0 ? 4 : c >= 0xE0 ? 3 : c >= 0xC0 ? 2 : 1;
    if (len > left) len = 1;
    if (len > 1) {
        c &= 0x3F >> (len - 1);
        for (size_t k = 1; k < len; k++) c = (c << 6) | (p[k] & 0x3F);
    }
    *i += len;
    return c;
}

/* Compares a and b (lengths an, bn) ignoring case, as Windows does for names. */
static int same_name(const char *a, size_t an, const char *b, size_t bn)
{
    static locale_t utf8;
    if (!utf8) utf8 = newlocale(LC_CTYPE_MASK, "C.UTF-8", (locale_t)0);
    size_t i = 0, j = 0;
    while (i < an && j < bn) {
        wint_t x = next_cp(a, an, &i), y = next_cp(b, bn, &j);
        if (utf8) { x = towlower_l(x, utf8); y = towlower_l(y, utf8); }
        else { if (x < 128) x = towlower(x); if (y < 128) y = towlower(y); }
        if (x != y) return 0;
    }
    return i == an && j == bn;
}

/* Trims blanks at both ends of [*s, *s + *n). */
static void trim(const char **s, size_t *n)
{
    while (*n && is_blank(**s)) { (*s)++; (*n)--; }
    while (*n && is_blank((*s)[*n - 1])) (*n)--;
}

/* One line of the file, split into a section header or a key line. */
typedef struct {
    size_t start, end, next;     /* line text [start, end), next line begins at next */
    int is_section;
    const char *name; size_t name_len;  /* section or key name, trimmed */
    const char *value; size_t value_len; /* key value, trimmed; NULL without '=' */
} Line;

static int parse_line(const char *buf, size_t size, size_t pos, Line *l)
{
    if (pos >= size) return 0;
    const char *nl = memchr(buf + pos, '\n', size - pos);
    l->start = pos;
    l->next = nl ? (size_t)(nl - buf) + 1 : size;
    l->end = nl ? (size_t)(nl - buf) : size;
    if (l->end > l->start && buf[l->end - 1] == '\r') l->end--;
    const char *s = buf + l->start;
    size_t n = l->end - l->start;
    trim(&s, &n);
    l->is_section = 0;
    l->value = NULL; l->value_len = 0;
    if (n && s[0] == '[') {
        const char *close = memrchr(s, ']', n);
        if (close) {
            l->is_section = 1;
            l->name = s + 1;
            l->name_len = (size_t)(close - s) - 1;
            trim(&l->name, &l->name_len);
            return 1;
        }
    }
    const char *eq = memchr(s, '=', n);
    l->name = s;
    l->name_len = eq ? (size_t)(eq - s) : n;
    trim(&l->name, &l->name_len);
    if (eq) {
        l->value = eq + 1;
        l->value_len = n - (size_t)(eq - s) - 1;
        trim(&l->value, &l->value_len);
    }
    return 1;
}

static int is_key(const Line *l)
{
    return !l->is_section && l->value && l->name_len && l->name[0] != ';';
}

/* The file name with '\' read as '/'. */
static char *unix_path(const char *name)
{
    char *p = strdup(name);
    if (p) for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

/* Reads the whole open file; returns NULL on failure. */
static char *read_all(int fd, size_t *size)
{
    struct stat st;
    if (fstat(fd, &st) != 0) return NULL;
    char *buf = malloc((size_t)st.st_size + 1);
    if (!buf) return NULL;
    size_t got = 0;
    while (got < (size_t)st.st_size) {
        ssize_t r = pread(fd, buf + got, (size_t)st.st_size - got, (off_t)got);
        if (r <= 0) break;
        got += (size_t)r;
    }
    buf[got] = 0;
    *size = got;
    return buf;
}

/* Finds section [sec]: *body is where its lines begin, *after where the next section begins. */
static int find_section(const char *buf, size_t size, const char *sec, size_t sec_len,
                        size_t *body, size_t *after)
{
    Line l;
    int in = 0;
    for (size_t pos = 0; parse_line(buf, size, pos, &l); pos = l.next) {
        if (!l.is_section) continue;
        if (in) { *after = l.start; return 1; }
        if (same_name(l.name, l.name_len, sec, sec_len)) {
            in = 1; *body = l.next;
        }
    }
    if (in) *after = size;
    return in;
}

/* Copies src (n bytes) into out (size bytes, at least 1) cut to size - 1; returns bytes copied. */
static uint32_t copy_value(char *out, uint32_t size, const char *src, size_t n)
{
    if (n > size - 1) n = size - 1;
    memcpy(out, src, n);
    out[n] = 0;
    return (uint32_t)n;
}

uint32_t GetPrivateProfileString(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                                 char *lpReturnedString, uint32_t nSize, const char *lpFileName)
{
    if (!lpReturnedString || nSize == 0) return 0;
    /* The default loses its trailing blanks. */
    const char *def = lpDefault ? lpDefault : "";
    size_t def_len = strlen(def);
    while (def_len && def[def_len - 1] == ' ') def_len--;

    char *buf = NULL;
    size_t size = 0;
    char *path = lpFileName ? unix_path(lpFileName) : NULL;
    int fd = path ? open(path, O_RDONLY) : -1;
    free(path);
    if (fd >= 0) {
        flock(fd, LOCK_SH);
        buf = read_all(fd, &size);
        close(fd);
    }

    const char *sec = lpAppName;
    size_t sec_len = strlen(sec);
    trim(&sec, &sec_len);
    size_t body, after;
    int found = buf && find_section(buf, size, sec, sec_len, &body, &after);
    Line l;

    const char *key = lpKeyName;
    size_t key_len = strlen(key);
    trim(&key, &key_len);
    const char *val = def;
    size_t val_len = def_len;
    if (found) {
        for (size_t pos = body; pos < after && parse_line(buf, after, pos, &l); pos = l.next) {
            if (is_key(&l) && same_name(l.name, l.name_len, key, key_len)) {
                val = l.value; val_len = l.value_len;
                /* Enclosing single or double quotes are dropped. */
                if (val_len >= 2 && (val[0] == '"' || val[0] == '\'') && val[val_len - 1] == val[0]) {
                    val++; val_len -= 2;
                }
                break;
            }
        }
    }
    uint32_t ret = copy_value(lpReturnedString, nSize, val, val_len);
    free(buf);
    return ret;
}

/* Replaces [from, to) of buf with text; returns the new buffer or NULL. */
static char *replace_range(const char *buf, size_t size, size_t from, size_t to, const char *text, size_t n,
                    size_t *new_size)
{
    char *out = malloc(size - (to - from) + n + 1);
    if (!out) return NULL;
    memcpy(out, buf, from);
    memcpy(out + from, text, n);
    memcpy(out + from + n, buf + to, size - to);
    *new_size = size - (to - from) + n;
    return out;
}

/* Declared as returning long (64 bits) by the callers, so the full 64 bits are set. */
int64_t WritePrivateProfileString(const char *lpAppName, const char *lpKeyName, const char *lpString,
                                  const char *lpFileName)
{
    if (!lpAppName || !lpKeyName || !lpFileName) return 0;
    char *path = unix_path(lpFileName);
    if (!path) return 0;
    int fd = open(path, lpString ? O_RDWR | O_CREAT : O_RDWR, 0666);
    free(path);
    if (fd < 0) return !lpString && errno == ENOENT; /* nothing to delete */
    flock(fd, LOCK_EX);
    size_t size = 0;
    char *buf = read_all(fd, &size);
    if (!buf) { close(fd); return 0; }

    const char *sec = lpAppName;
    size_t sec_len = strlen(sec);
    trim(&sec, &sec_len);
    size_t body = 0, after = 0, from = 0, to = 0;
    int found = find_section(buf, size, sec, sec_len, &body, &after);
    const char *key = lpKeyName;
    size_t key_len = strlen(key);
    trim(&key, &key_len);
    /* "sep" starts the new text on a line of its own when the file lacks a last line end. */
    const char *sep = size && buf[size - 1] != '\n' ? "\r\n" : "";
    char *text = NULL;
    Line l;

    if (!found) {                           /* new section at the end */
        if (lpString && asprintf(&text, "%s[%.*s]\r\n%.*s=%s\r\n", sep, (int)sec_len, sec,
                                 (int)key_len, key, lpString) < 0) text = NULL;
        from = to = size;
        if (lpString && !text) { free(buf); close(fd); return 0; }
    } else {
        size_t last = body;                 /* after the section's last non-blank line */
        int hit = 0;
        for (size_t pos = body; pos < after && parse_line(buf, after, pos, &l); pos = l.next) {
            if (is_key(&l) && same_name(l.name, l.name_len, key, key_len)) { hit = 1; break; }
            if (l.name_len || l.value) last = l.next;
        }
        if (hit && !lpString) {             /* delete the key */
            from = l.start; to = l.next;
        } else if (hit) {                   /* new value, the key keeps its spelling */
            from = l.start; to = l.end;
            if (asprintf(&text, "%.*s=%s", (int)l.name_len, l.name, lpString) < 0) text = NULL;
        } else if (lpString) {              /* new key at the end of the section */
            from = to = last;
            if (asprintf(&text, "%s%.*s=%s\r\n", last == size ? sep : "", (int)key_len, key,
                         lpString) < 0) text = NULL;
        }
        if (lpString && !text) { free(buf); close(fd); return 0; }
    }

    int ok = 1;
    if (text || from != to) {
        size_t new_size;
        char *out = replace_range(buf, size, from, to, text ? text : "", text ? strlen(text) : 0, &new_size);
        ok = out && ftruncate(fd, 0) == 0;
        for (size_t done = 0; ok && done < new_size; ) {
            ssize_t w = pwrite(fd, out + done, new_size - done, (off_t)done);
            if (w <= 0) ok = 0; else done += (size_t)w;
        }
        free(out);
    }
    free(text);
    free(buf);
    close(fd);
    return ok;
}
