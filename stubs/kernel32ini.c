/* Stand-in for KERNEL32.DLL's two INI functions that Form1 declares, which only Windows has.
   Built into a shared library and loaded with LD_PRELOAD, so that Mono finds both in its own
   process. Section and key names match without regard to case; other lines stay as they are. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *read_all(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *text;
    long len;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    len = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(len + 1);
    text[fread(text, 1, len, f)] = 0;
    fclose(f);
    return text;
}

static void trim(const char **s, const char **e)
{
    while (*s < *e && isspace((unsigned char)**s)) (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1])) (*e)--;
}

static int same(const char *s, const char *e, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(e - s) == n && strncasecmp(s, name, n) == 0;
}

/* Looks for key in [section]. Where found, sets *vs and *ve around its value and returns 1.
   *add is where a new key of the section goes (after its last line), NULL without the section. */
static int find(const char *text, const char *section, const char *key,
                const char **vs, const char **ve, const char **add)
{
    const char *p = text;
    int in = 0;
    *add = NULL;
    while (*p) {
        const char *e = strchr(p, '\n'), *s = p, *t, *eq;
        if (!e) e = p + strlen(p);
        t = e;
        p = *e ? e + 1 : e;
        trim(&s, &t);
        if (s == t) continue;
        if (*s == '[') {
            const char *close = memchr(s, ']', t - s);
            in = close && same(s + 1, close, section);
        } else if (in && (eq = memchr(s, '=', t - s))) {
            const char *ke = eq;
            trim(&s, &ke);
            if (same(s, ke, key)) {
                *vs = eq + 1;
                *ve = t;
                trim(vs, ve);
                return 1;
            }
        }
        if (in) *add = p;
    }
    return 0;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char *text = read_all(file);
    const char *vs, *ve, *add, *rest;
    FILE *f;
    int ok;
    if (!text) text = calloc(1, 1);
    f = fopen(file, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    if (find(text, section, key, &vs, &ve, &add)) {
        fwrite(text, 1, vs - text, f);
        fputs(value, f);
        rest = ve;
    } else {
        rest = add ? add : text + strlen(text);
        fwrite(text, 1, rest - text, f);
        if (rest > text && rest[-1] != '\n') fputs("\r\n", f);
        if (!add) fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    fputs(rest, f);
    ok = !ferror(f);
    ok = fclose(f) == 0 && ok;
    free(text);
    return ok;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char *text = read_all(file);
    const char *vs = def ? def : "", *ve = vs + strlen(vs), *add;
    int n;
    if (size <= 0) {
        free(text);
        return 0;
    }
    if (text) find(text, section, key, &vs, &ve, &add);
    n = ve - vs < size - 1 ? (int)(ve - vs) : size - 1;
    memcpy(buffer, vs, n);
    buffer[n] = 0;
    free(text);
    return n;
}
