/* Stand-in for Windows' kernel32.dll under Mono on Linux, for the Declares in src/Winapi32.vb:
 * GetPrivateProfileStringA and WritePrivateProfileStringA (Windows INI-file behaviour: sections
 * and keys matched without regard to ASCII case, '\' in paths taken as '/') and Sleep.
 * Built as libkernel32.so beside SyncMasterNET.exe, where Mono finds it for Lib "kernel32". */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

static int blank(char c) { return c == ' ' || c == '\t' || c == '\r' || c == '\n' || c == '\v' || c == '\f'; }
static char lower(char c) { return c >= 'A' && c <= 'Z' ? c + 32 : c; }

/* Does [b,e) equal s, both trimmed, ignoring ASCII case? */
static int same(const char *b, const char *e, const char *s)
{
    const char *se = s + strlen(s);
    while (blank(*s)) s++;
    while (se > s && blank(se[-1])) se--;
    while (b < e && blank(*b)) b++;
    while (e > b && blank(e[-1])) e--;
    if (e - b != se - s) return 0;
    for (; b < e; b++, s++) if (lower(*b) != lower(*s)) return 0;
    return 1;
}

/* The whole file, NUL-terminated, or NULL when it cannot be read. The path's '\' become '/'. */
static char *load(const char *name, char **path)
{
    char *p = strdup(name), *text = NULL, *c;
    long n;
    FILE *f;
    for (c = p; *c; c++) if (*c == '\\') *c = '/';
    *path = p;
    if (!(f = fopen(p, "rb"))) return NULL;
    if (fseek(f, 0, SEEK_END) == 0 && (n = ftell(f)) >= 0 && fseek(f, 0, SEEK_SET) == 0
        && (text = malloc(n + 1)) != NULL) text[fread(text, 1, n, f)] = 0;
    fclose(f);
    return text;
}

struct hit {
    const char *sec, *sec_stop; /* the section's header line; where the next section begins */
    const char *sec_end;        /* just after the section's last non-blank line */
    const char *line, *line_end; /* the key's line, with its line break */
    const char *val, *val_end;  /* the key's value, trimmed */
};

static void find(const char *text, const char *section, const char *key, struct hit *h)
{
    const char *ls, *le, *b, *e, *eq;
    int in = 0;
    memset(h, 0, sizeof *h);
    for (ls = text; *ls; ls = le) {
        le = strchr(ls, '\n');
        le = le ? le + 1 : ls + strlen(ls);
        for (b = ls, e = le; b < e && blank(*b); b++) ;
        while (e > b && blank(e[-1])) e--;
        if (b < e && *b == '[') {
            if (in) { h->sec_stop = ls; return; }
            for (eq = b + 1; eq < e && *eq != ']'; eq++) ;
            if (same(b + 1, eq, section)) { in = 1; h->sec = ls; h->sec_end = le; }
            continue;
        }
        if (!in || b == e) continue;
        h->sec_end = le;
        if (*b == ';' || h->line || !key || !(eq = memchr(b, '=', e - b))) continue;
        if (!same(b, eq, key)) continue;
        h->line = ls; h->line_end = le;
        for (h->val = eq + 1; h->val < e && blank(*h->val); h->val++) ;
        h->val_end = e;
    }
    if (in) h->sec_stop = ls;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *buf, unsigned int size, const char *file)
{
    const char *v = def ? def : "", *ve = v + strlen(v);
    char *path = NULL, *text = NULL;
    size_t n;
    struct hit h;
    if (!buf || size == 0) return 0;
    while (ve > v && blank(ve[-1])) ve--;
    if (section && key && file && (text = load(file, &path)) != NULL) {
        find(text, section, key, &h);
        if (h.line) {
            v = h.val; ve = h.val_end;
            if (ve - v >= 2 && (*v == '"' || *v == '\'') && ve[-1] == *v) { v++; ve--; }
        }
    } else if (!section || !key) {
        v = ve = ""; /* listing sections or keys is not supported */
    }
    n = (size_t)(ve - v) < size - 1 ? (size_t)(ve - v) : size - 1;
    memmove(buf, v, n);
    buf[n] = 0;
    free(text);
    free(path);
    return (unsigned int)n;
}

/* Adds or replaces key=value in section (value NULL: removes the key; key NULL: the section). */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char *path = NULL, *text, *old;
    const char *nl, *cut, *resume, *add = "";
    struct hit h;
    FILE *f;
    int ok;
    if (!section || !file) return 0;
    old = text = load(file, &path);
    if (!text) text = "";
    nl = strstr(text, "\r\n") || !strchr(text, '\n') ? "\r\n" : "\n";
    find(text, section, key, &h);
    if (!key) {
        if (!h.sec) { free(old); free(path); return 1; }
        cut = h.sec; resume = h.sec_stop;
    } else if (h.line) {
        cut = value ? h.val : h.line;
        resume = value ? h.val_end : h.line_end;
        if (!value) value = "";
    } else if (!value) {
        free(old); free(path); return 1;
    } else if (h.sec) {
        cut = resume = h.sec_end;
        if (cut > text && cut[-1] != '\n') add = nl;
    } else {
        cut = resume = text + strlen(text);
        if (cut > text && cut[-1] != '\n') add = nl;
    }
    ok = (f = fopen(path, "wb")) != NULL;
    if (ok) {
        fwrite(text, 1, cut - text, f);
        if (key && !h.line && value) {
            fputs(add, f);
            if (!h.sec) fprintf(f, "[%s]%s", section, nl);
            fprintf(f, "%s=%s%s", key, value, nl);
        } else if (key && h.line) {
            fputs(value, f);
        }
        fputs(resume, f);
        ok = !ferror(f);
        ok = (fclose(f) == 0) && ok;
    }
    free(old);
    free(path);
    return ok;
}

/* Sleep's Declare says Lib "kernel32.dll", which Mono's /etc/mono/config maps to __Internal, the
 * process's global symbols. So, once loaded for Lib "kernel32" (ReadFromINI runs first), this
 * library makes its symbols global, where that lookup finds Sleep. */
__attribute__((constructor)) static void make_global(void)
{
    Dl_info d;
    if (dladdr((void *)make_global, &d) && d.dli_fname)
        dlopen(d.dli_fname, RTLD_LAZY | RTLD_NOLOAD | RTLD_GLOBAL);
}

void Sleep(unsigned int ms)
{
    struct timespec t;
    t.tv_sec = ms / 1000;
    t.tv_nsec = (long)(ms % 1000) * 1000000L;
    while (nanosleep(&t, &t) == -1 && errno == EINTR) ;
}
