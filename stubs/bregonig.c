/* Stand-in for bregonig.dll, a Windows DLL: the four functions that InterfaceFunctions.vb
   declares, over Debian's Oniguruma. Text is NUL-terminated UTF-16 (Oniguruma's UTF-16LE);
   offsets are pointers into the caller's text. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <oniguruma.h>

typedef uint16_t wchar;

/* Field order and sizes of the BREGEXP Structure in InterfaceFunctions.vb. */
typedef struct {
    wchar *outp, *outendp;
    int splitctr;
    wchar **splitpp;
    int rsv1;
    wchar *parap, *paraendp, *transtblp;
    wchar **startpp, **endpp;
    int nparens;
} BREGEXP;

static size_t wlen(const wchar *s) { size_t n = 0; while (s[n]) n++; return n; }

static int has(const wchar *opt, wchar c) { for (; opt && *opt; opt++) if (*opt == c) return 1; return 0; }

/* A record is made when *rxp is NULL, reused when the caller hands it back, freed by BRegfree. */
static BREGEXP *reset(BREGEXP **rxp) {
    BREGEXP *rx = *rxp ? *rxp : (*rxp = calloc(1, sizeof(BREGEXP)));
    free(rx->outp); free(rx->startpp); free(rx->endpp);
    memset(rx, 0, sizeof *rx);
    return rx;
}

void BRegfree(BREGEXP *rx) {
    if (!rx) return;
    free(rx->outp); free(rx->startpp); free(rx->endpp);
    free(rx);
}

/* Compiles pattern; on failure writes Oniguruma's message to msg (80 characters at most). */
static int compile(const wchar *pattern, const wchar *opt, regex_t **reg, wchar *msg) {
    static OnigEncoding enc[] = { ONIG_ENCODING_UTF16_LE };
    OnigErrorInfo einfo;
    UChar text[ONIG_MAX_ERROR_MESSAGE_LEN];
    onig_initialize(enc, 1);
    int r = onig_new(reg, (const UChar *)pattern, (const UChar *)(pattern + wlen(pattern)),
                     has(opt, 'i') ? ONIG_OPTION_IGNORECASE : ONIG_OPTION_NONE,
                     ONIG_ENCODING_UTF16_LE, ONIG_SYNTAX_DEFAULT, &einfo);
    if (r == ONIG_NORMAL) return 0;
    onig_error_code_to_str(text, r, &einfo);
    int i = 0;
    for (; text[i] && i < 79; i++) msg[i] = text[i];
    msg[i] = 0;
    return r < 0 ? r : -1;
}

static const wchar *at(const wchar *s, OnigRegion *rg, int i, int end) {
    return rg->beg[i] < 0 ? NULL : (const wchar *)((const UChar *)s + (end ? rg->end[i] : rg->beg[i]));
}

wchar *BRegexpVersion(const wchar *version) {
    static wchar out[64];
    const char *name = "bregonig stand-in on Oniguruma ", *v = onig_version();
    int i = 0;
    (void)version;
    for (; *name; name++) out[i++] = *name;
    for (; *v && i < 63; v++) out[i++] = *v;
    out[i] = 0;
    return out;
}

int BoMatch(const wchar *pattern, const wchar *options, const wchar *strstart, const wchar *targetstart,
            const wchar *targetend, int one_shot, BREGEXP **rxp, wchar *msg) {
    regex_t *reg;
    BREGEXP *rx = reset(rxp);
    (void)one_shot;
    int r = compile(pattern, options, &reg, msg);
    if (r < 0) return r;
    OnigRegion *rg = onig_region_new();
    r = onig_search(reg, (const UChar *)strstart, (const UChar *)targetend, (const UChar *)targetstart,
                    (const UChar *)targetend, rg, ONIG_OPTION_NONE);
    if (r >= 0) {
        rx->nparens = onig_number_of_captures(reg);
        rx->startpp = calloc(rx->nparens + 1, sizeof(wchar *));
        rx->endpp = calloc(rx->nparens + 1, sizeof(wchar *));
        for (int i = 0; i <= rx->nparens && i < rg->num_regs; i++) {
            rx->startpp[i] = (wchar *)at(strstart, rg, i, 0);
            rx->endpp[i] = (wchar *)at(strstart, rg, i, 1);
        }
    }
    onig_region_free(rg, 1);
    onig_free(reg);
    return r >= 0 ? 1 : (r == ONIG_MISMATCH ? 0 : r);
}

/* Appends n characters to the result being built in rx->outp. */
static void put(BREGEXP *rx, size_t *len, size_t *cap, const wchar *s, size_t n) {
    if (*len + n + 1 > *cap) {
        *cap = (*len + n + 1) * 2;
        rx->outp = realloc(rx->outp, *cap * sizeof(wchar));
    }
    memcpy(rx->outp + *len, s, n * sizeof(wchar));
    *len += n;
}

int BoSubst(const wchar *pattern, const wchar *subst, const wchar *options, const wchar *strstart,
            const wchar *targetstart, const wchar *targetend, void *callback, BREGEXP **rxp, wchar *msg) {
    regex_t *reg;
    BREGEXP *rx = reset(rxp);
    size_t len = 0, cap = 0;
    int count = 0, global = has(options, 'g');
    (void)callback;
    int r = compile(pattern, options, &reg, msg);
    if (r < 0) return r;
    rx->nparens = onig_number_of_captures(reg);
    OnigRegion *rg = onig_region_new();
    const wchar *pos = targetstart;
    while (pos <= targetend &&
           onig_search(reg, (const UChar *)strstart, (const UChar *)targetend, (const UChar *)pos,
                       (const UChar *)targetend, rg, ONIG_OPTION_NONE) >= 0) {
        const wchar *ms = at(strstart, rg, 0, 0), *me = at(strstart, rg, 0, 1);
        put(rx, &len, &cap, pos, ms - pos);
        for (const wchar *p = subst; *p; p++) {
            int g = -1;
            if (p[0] == '$' && p[1] >= '0' && p[1] <= '9') g = p[1] - '0';
            else if (p[0] == '$' && p[1] == '&') g = 0;
            if (g < 0) { put(rx, &len, &cap, p, 1); continue; }
            p++;
            if (g <= rx->nparens && g < rg->num_regs && rg->beg[g] >= 0)
                put(rx, &len, &cap, at(strstart, rg, g, 0), at(strstart, rg, g, 1) - at(strstart, rg, g, 0));
        }
        count++;
        pos = me;
        if (me == ms) {
            if (ms < targetend) put(rx, &len, &cap, ms, 1);
            pos = ms + 1;
        }
        if (!global) break;
    }
    if (pos < targetend) put(rx, &len, &cap, pos, targetend - pos);
    if (len == 0) { free(rx->outp); rx->outp = NULL; }
    else { rx->outp[len] = 0; rx->outendp = rx->outp + len; }
    onig_region_free(rg, 1);
    onig_free(reg);
    return count;
}
