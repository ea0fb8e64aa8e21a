/*
 * STAND-IN for the eKasa fiscal printer and its communication library
 * eKasaEFoxComm.dll. Neither exists here; this small native library plays one printer in memory
 * so that the library's own code (src/ElcomEKasa) runs unchanged through its DllImports.
 * It exports only the functions that the library calls. Everything the printer would print, and
 * what the drawer, the beeper and the customer display do, is appended as plain text to one paper
 * file: $EKASA_PAPIER, or eKasaPapier.txt in the current folder.
 * Amounts in the *Num calls carry three implied decimals (1.5 is 1500).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <stdarg.h>

#define MAXH 64
#define MAXDOC 4096
#define MAXTR 4096
#define LINE 512
#define BODY 65536

enum { E_HANDLE = 2, E_NODOC = 101, E_DOCOPEN = 102, E_SHORT = 103, E_UNKNOWN = 106,
       E_NODAY = 107, E_NONE = 108, E_PARAM = 109 };

typedef struct { int number; int type; time_t when; long total; char uid[40], okp[40], pkp[48]; } Registered;
typedef struct { char id[64]; int status; } Transaction;

static struct {
    int handles[MAXH];
    int next_handle, open_count;
    char response[4096];
    long clock_offset;
    time_t fiscalised, last_z, last_reset, day_start;
    int day_open, training;
    char props[100][128];
    int vat_flag[6]; long vat_rate[6];
    char pay_name[6][64]; int pay_type[6];
    int err_code; char err_text[128];
    /* open document: 0 none, 1 fiscal, 2 non-fiscal */
    int doc, doc_type; char doc_tid[64];
    long doc_total, doc_cash, pay_value[6];
    char body[BODY];
    /* day counters */
    int cnt_docs, cnt_in, cnt_out, cnt_inv;
    long day_total, in_total, out_total, inv_pos, inv_neg, grand;
    Registered reg[MAXDOC]; int nreg;
    Transaction tr[MAXTR]; int ntr;
    char last_doc[BODY];
} P;

static time_t now_printer(void) { return time(NULL) + P.clock_offset; }

static void fmt_date(time_t t, const char *fmt, char *out, size_t n) {
    struct tm tm; localtime_r(&t, &tm); strftime(out, n, fmt, &tm);
}

/* ddMMyyyyHHmm[ss] -> time_t, -1 when malformed */
static time_t parse_date(const char *s) {
    struct tm tm; memset(&tm, 0, sizeof tm);
    int len = (int)strlen(s);
    if (len < 12 || sscanf(s, "%2d%2d%4d%2d%2d", &tm.tm_mday, &tm.tm_mon, &tm.tm_year, &tm.tm_hour, &tm.tm_min) != 5)
        return -1;
    if (len >= 14) sscanf(s + 12, "%2d", &tm.tm_sec);
    tm.tm_mon -= 1; tm.tm_year -= 1900; tm.tm_isdst = -1;
    return mktime(&tm);
}

static void fmt_amount(long v, char *out) {
    long a = v < 0 ? -v : v, cents = (a + 5) / 10;
    sprintf(out, "%s%ld.%02ld", v < 0 && cents ? "-" : "", cents / 100, cents % 100);
}

/* "12.50" -> 12500 */
static long parse_amount(const char *s) {
    int neg = (*s == '-'); if (neg || *s == '+') s++;
    long whole = 0, frac = 0, scale = 1000;
    while (*s >= '0' && *s <= '9') whole = whole * 10 + (*s++ - '0');
    if (*s == '.' || *s == ',') for (s++; *s >= '0' && *s <= '9'; s++) if (scale > 1) { scale /= 10; frac += (*s - '0') * scale; }
    return (neg ? -1 : 1) * (whole * 1000 + frac);
}

/* appends formatted text to out, never past size */
static void append(char *out, size_t size, const char *fmt, ...) {
    size_t len = strlen(out);
    va_list args;
    va_start(args, fmt);
    if (len < size) vsnprintf(out + len, size - len, fmt, args);
    va_end(args);
}

static void paper(const char *text) {
    const char *path = getenv("EKASA_PAPIER");
    FILE *f = fopen(path && *path ? path : "eKasaPapier.txt", "a");
    if (!f) return;
    fputs(text, f);
    fclose(f);
}

static void body_add(const char *fmt, const char *a, const char *b, const char *c) {
    char line[LINE];
    snprintf(line, sizeof line, fmt, a, b, c);
    if (strlen(P.body) + strlen(line) + 2 < BODY) { strcat(P.body, line); strcat(P.body, "\n"); }
}

static int fail(int code, const char *text) {
    P.err_code = code;
    snprintf(P.err_text, sizeof P.err_text, "%s", text);
    return code;
}

static int valid(int h) {
    for (int i = 0; i < MAXH; i++) if (h > 0 && P.handles[i] == h) return 1;
    return 0;
}

static void set_transaction(const char *id, int status) {
    for (int i = 0; i < P.ntr; i++)
        if (strcmp(P.tr[i].id, id) == 0) { P.tr[i].status = status; return; }
    if (P.ntr < MAXTR) { snprintf(P.tr[P.ntr].id, 64, "%s", id); P.tr[P.ntr++].status = status; }
}

static void fresh_printer(void) {
    memset(&P, 0, sizeof P);
    P.next_handle = 1;
    P.fiscalised = P.last_z = P.last_reset = time(NULL);
    for (int i = 0; i < 100; i++) strcpy(P.props[i], "0");
    strcpy(P.props[2], "1");
    strcpy(P.props[8], "1.19 eKasa");
    strcpy(P.props[11], "EF00000001");
    strcpy(P.props[15], "40");
    strcpy(P.props[30], "8192"); strcpy(P.props[31], "8192");
    strcpy(P.props[34], "1");
    strcpy(P.props[75], "12345678"); strcpy(P.props[76], "2020123456"); strcpy(P.props[77], "SK2020123456");
    strcpy(P.props[78], "88812345678900001");
    strcpy(P.props[80], "256");
    int flags[6] = {0, 1, 1, 2, 3, 5}; long rates[6] = {0, 230000, 190000, 0, 0, 0};
    memcpy(P.vat_flag, flags, sizeof flags); memcpy(P.vat_rate, rates, sizeof rates);
}

/* ---------------------------------------------------------------- connection */

static int connect_any(void) {
    if (P.open_count == 0) fresh_printer();
    for (int i = 0; i < MAXH; i++)
        if (P.handles[i] == 0) { P.handles[i] = P.next_handle++; P.open_count++; return P.handles[i]; }
    return 0;
}

int ConnectUSB(const char *port) { (void)port; return connect_any(); }
int ConnectTCP(const char *address) { (void)address; return connect_any(); }
int ConnectRS232(const char *port, int speed, unsigned char link) { (void)port; (void)speed; (void)link; return connect_any(); }

int Disconnect(int h) {
    for (int i = 0; i < MAXH; i++)
        if (h > 0 && P.handles[i] == h) { P.handles[i] = 0; P.open_count--; return 0; }
    return E_HANDLE;
}

int GetLastCommandResponse(int h, char *buffer, int length) {
    if (!valid(h) || length <= 0) return -1;
    int n = (int)strlen(P.response);
    if (n > length - 1) n = length - 1;
    memcpy(buffer, P.response, n);
    buffer[n] = 0;
    return n;
}

/* ---------------------------------------------------------------- fiscal documents */

static const char *doc_name(int type) {
    switch (type) {
        case 1: return "POKLADNIČNÝ DOKLAD";
        case 3: return "VKLAD";
        case 4: return "VÝBER";
        default: return "ÚHRADA FAKTÚRY";
    }
}

int BeginReceipt(int h, int type, int how, const char *tid) {
    (void)how;
    if (!valid(h)) return E_HANDLE;
    if (P.doc) return fail(E_DOCOPEN, "Doklad je už otvorený");
    if (type != 1 && type != 3 && type != 4 && type != 5) return fail(E_PARAM, "Neznámy typ dokladu");
    if (!P.day_open) { P.day_open = 1; P.day_start = now_printer(); }
    P.doc = 1; P.doc_type = type; P.doc_total = 0; P.doc_cash = 0; P.body[0] = 0;
    memset(P.pay_value, 0, sizeof P.pay_value);
    snprintf(P.doc_tid, sizeof P.doc_tid, "%s", tid ? tid : "");
    set_transaction(P.doc_tid, 6);
    return 0;
}

int SaleItemNum(int h, int type, const char *name, int price, int quantity, int vat, int special,
                int unit_price, const char *unit, const char *reference, const char *pre, const char *post) {
    (void)special; (void)pre; (void)post;
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 1) return fail(E_NODOC, "Nie je otvorený fiškálny doklad");
    if (type != 1 && type != 3) return fail(E_PARAM, "Neznámy typ položky");
    if (vat < 1 || vat > 5) return fail(E_PARAM, "Neznáma DPH skupina");
    P.doc_total += type == 1 ? price : -price;
    char q[32], u[32], c[64], l[LINE];
    sprintf(q, "%d.%03d", quantity / 1000, abs(quantity % 1000));
    fmt_amount(unit_price, u);
    fmt_amount(type == 1 ? price : -price, c);
    snprintf(l, sizeof l, "  %s %s x %s = %s  DPH %d", q, unit ? unit : "", u, c, vat);
    body_add("%s", name ? name : "", 0, 0);
    body_add("%s%s%s", l, reference && *reference ? "  ref. " : "", reference && *reference ? reference : "");
    return 0;
}

int ItemAdjustNum(int h, int type, const char *description, int value, int vat, int special,
                  const char *pre, const char *post) {
    (void)special; (void)pre; (void)post;
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 1) return fail(E_NODOC, "Nie je otvorený fiškálny doklad");
    if (type != 1 && type != 2) return fail(E_PARAM, "Neznámy typ úpravy");
    P.doc_total += type == 2 ? value : -value;
    char c[32], v[16];
    fmt_amount(type == 2 ? value : -value, c);
    sprintf(v, "%d", vat);
    body_add("%s  %s  DPH %s", description ? description : "", c, v);
    return 0;
}

int PrintRecMessage(int h, int type, const char *message) {
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 1) return fail(E_NODOC, "Nie je otvorený fiškálny doklad");
    body_add("%s", type == 4 && (!message || !*message) ? "----------------------------------------" : message ? message : "", 0, 0);
    return 0;
}

int PaymentIdNum(int h, int total, int value, int entry, const char *pre, const char *post) {
    (void)total; (void)pre; (void)post;
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 1) return fail(E_NODOC, "Nie je otvorený fiškálny doklad");
    if (entry < 1 || entry > 5) return fail(E_PARAM, "Neznáme platidlo");
    P.pay_value[entry] += value;
    return 0;
}

/* five-cent rounding of an amount in thousandths, away from zero; a nonzero amount stays nonzero */
static long round5(long v) {
    long a = v < 0 ? -v : v, r = a > 0 && a <= 20 ? 50 : (a + 25) / 50 * 50;
    return v < 0 ? -r : r;
}

static void register_document(void) {
    time_t when = now_printer();
    int number = 1;
    if (P.nreg > 0) {
        struct tm a, b; localtime_r(&P.reg[P.nreg - 1].when, &a); localtime_r(&when, &b);
        if (a.tm_year == b.tm_year && a.tm_mon == b.tm_mon) number = P.reg[P.nreg - 1].number + 1;
    }
    if (P.nreg == MAXDOC) { memmove(P.reg, P.reg + 1, sizeof(Registered) * (MAXDOC - 1)); P.nreg--; }
    Registered *r = &P.reg[P.nreg++];
    r->number = number; r->type = P.doc_type; r->when = when;
    r->total = (P.doc_type == 3 || P.doc_type == 4) ? P.doc_cash : P.doc_total;
    P.cnt_docs++;
    switch (P.doc_type) {
        case 3: P.cnt_in++; P.in_total += r->total; break;
        case 4: P.cnt_out++; P.out_total += r->total; break;
        case 5:
            P.cnt_inv++;
            if (r->total >= 0) P.inv_pos += r->total; else P.inv_neg -= r->total;
            /* fall through */
        default: P.day_total += r->total; P.grand += r->total;
    }
}

int EndFiscalReceipt(int h, unsigned char separation) {
    (void)separation;
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 1) return fail(E_NODOC, "Nie je otvorený fiškálny doklad");
    long paid = 0, noncash = 0, total = P.doc_total, due = total;
    for (int i = 1; i <= 5; i++) { paid += P.pay_value[i]; if (i != 1) noncash += P.pay_value[i]; }
    int cash_doc = P.doc_type == 3 || P.doc_type == 4;
    if (!cash_doc) {
        if (labs(total) - labs(paid) > 20) return fail(E_SHORT, "Platby nepokrývajú sumu dokladu");
        if (P.pay_value[1]) due = noncash + round5(total - noncash);
    }
    char out[BODY + 2048] = "", a[32], when[32];
    time_t now = now_printer();
    fmt_date(now, "%d.%m.%Y %H:%M:%S", when, sizeof when);
    Registered *r = NULL;
    if (P.training) {
        append(out, sizeof out, "\n*** TRÉNINGOVÝ DOKLAD - NIE JE DAŇOVÝ DOKLAD ***\n%s\n", doc_name(P.doc_type));
    } else {
        register_document();
        r = &P.reg[P.nreg - 1];
        unsigned long hash = 5381;
        for (const char *s = P.body; *s; s++) hash = hash * 33 + (unsigned char)*s;
        hash ^= (unsigned long)now * 2654435761u ^ (unsigned long)r->number;
        snprintf(r->uid, sizeof r->uid, "O-%08lX%08lX", hash & 0xFFFFFFFFul, (unsigned long)now & 0xFFFFFFFFul);
        snprintf(r->okp, sizeof r->okp, "%08lX-%08lX", (hash >> 7) & 0xFFFFFFFFul, (unsigned long)r->number * 7919ul);
        snprintf(r->pkp, sizeof r->pkp, "PKP%016lX%04X", hash, r->number);
        append(out, sizeof out, "\n%s\nDKP: %s\nČíslo dokladu: %d\n", doc_name(P.doc_type), P.props[78], r->number);
    }
    append(out, sizeof out, "%s", P.body);
    if (cash_doc) {
        fmt_amount(P.doc_cash, a);
        append(out, sizeof out, "Suma: %s\n", a);
    } else {
        fmt_amount(total, a);
        append(out, sizeof out, "SPOLU EUR: %s\n", a);
        if (due != total) {
            fmt_amount(due - total, a);
            append(out, sizeof out, "Zaokrúhlenie: %s\n", a);
        }
        for (int i = 1; i <= 5; i++) if (P.pay_value[i]) {
            fmt_amount(P.pay_value[i], a);
            append(out, sizeof out, "%s: %s\n", *P.pay_name[i] ? P.pay_name[i] : "Platba", a);
        }
        fmt_amount(labs(paid) > labs(due) ? paid - due : 0, a);
        append(out, sizeof out, "Vydané: %s\n", a);
    }
    append(out, sizeof out, "%s\n", when);
    if (r) {
        append(out, sizeof out, "UID: %s\nOKP: %s\nPKP: %s\n", r->uid, r->okp, r->pkp);
        snprintf(P.last_doc, sizeof P.last_doc, "%s", out);
    }
    paper(out);
    set_transaction(P.doc_tid, 2);
    P.doc = 0;
    return 0;
}

/* ---------------------------------------------------------------- non-fiscal documents */

int BeginNonFiscal(int h) {
    if (!valid(h)) return E_HANDLE;
    if (P.doc) return fail(E_DOCOPEN, "Doklad je už otvorený");
    P.doc = 2; P.body[0] = 0;
    return 0;
}

int PrintNormal(int h, const char *text) {
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 2) return fail(E_NODOC, "Nie je otvorený nefiškálny doklad");
    body_add("%s", text ? text : "", 0, 0);
    return 0;
}

int EndNonFiscal(int h, int separation) {
    (void)separation;
    if (!valid(h)) return E_HANDLE;
    if (P.doc != 2) return fail(E_NODOC, "Nie je otvorený nefiškálny doklad");
    paper("\nNEFIŠKÁLNY DOKLAD\n");
    paper(P.body);
    P.doc = 0;
    return 0;
}

/* ---------------------------------------------------------------- commands */

static int field(const char *params, int index, char *out, size_t n) {
    const char *s = params ? params : "";
    for (int i = 0; i < index; i++) { s = strchr(s, '\t'); if (!s) { *out = 0; return 0; } s++; }
    size_t len = strcspn(s, "\t");
    if (len >= n) len = n - 1;
    memcpy(out, s, len); out[len] = 0;
    return 1;
}

static void day_report(const char *title) {
    char out[2048], a[32], b[32], c[32], d[32], e[32], when[32];
    fmt_amount(P.day_total, a); fmt_amount(P.in_total, b); fmt_amount(P.out_total, c);
    fmt_amount(P.inv_pos - P.inv_neg, d); fmt_amount(P.grand, e);
    fmt_date(now_printer(), "%d.%m.%Y %H:%M", when, sizeof when);
    snprintf(out, sizeof out, "\n%s\n%s\nDoklady: %d\nVklady: %d  %s\nVýbery: %d  %s\nÚhrady faktúr: %d  %s\n"
             "Obrat dňa: %s\nCelkový obrat: %s\n", title, when, P.cnt_docs, P.cnt_in, b, P.cnt_out, c, P.cnt_inv, d, a, e);
    paper(out);
}

static int command(const char *name, const char *params, char *r) {
    char f0[256], f1[256], f2[256], f3[256], line[LINE], a[32], s1[32], s2[32];
    field(params, 0, f0, sizeof f0); field(params, 1, f1, sizeof f1);
    field(params, 2, f2, sizeof f2); field(params, 3, f3, sizeof f3);
    int n = atoi(f0);

    if (!strcmp(name, "getProperty")) {
        if (n < 0 || n > 99) return fail(E_PARAM, "Neznáma vlastnosť");
        const char *v = P.props[n]; char buf[32];
        switch (n) {
            case 1: sprintf(buf, "%d", P.doc == 1 ? 2 : P.doc == 2 ? 5 : 1); v = buf; break;
            case 3: v = P.day_open ? "1" : "0"; break;
            case 4: v = P.training ? "1" : "0"; break;
            case 17: v = P.err_text; break;
            case 27: sprintf(buf, "%d", P.err_code); v = buf; break;
        }
        sprintf(r, "%d\t%s", n, v);
    } else if (!strcmp(name, "setProperty")) {
        if (n < 0 || n > 99) return fail(E_PARAM, "Neznáma vlastnosť");
        snprintf(P.props[n], sizeof P.props[n], "%s", f1);
    } else if (!strcmp(name, "getDate")) {
        time_t t = n == 1 ? P.fiscalised : n == 2 ? P.last_z : n == 3 ? P.last_reset
                 : n == 6 && P.day_open ? P.day_start : now_printer();
        fmt_date(t, "%d%m%Y%H%M%S", a, sizeof a);
        sprintf(r, "%d\t%s", n, a);
    } else if (!strcmp(name, "setDate")) {
        time_t t = parse_date(f0);
        if (t == -1) return fail(E_PARAM, "Chybný dátum");
        P.clock_offset = (long)(t - time(NULL));
    } else if (!strcmp(name, "getVatEntry") || !strcmp(name, "setVatEntry")) {
        if (n < 1 || n > 5) return fail(E_PARAM, "Neznáma DPH skupina");
        if (name[0] == 's') { P.vat_flag[n] = atoi(f1); P.vat_rate[n] = parse_amount(f2) * 10; }
        else sprintf(r, "%d\t%d\t%ld.%04ld", n, P.vat_flag[n], P.vat_rate[n] / 10000, P.vat_rate[n] % 10000);
    } else if (!strcmp(name, "getPaymentEntry") || !strcmp(name, "setPaymentEntry")) {
        if (n < 1 || n > 5) return fail(E_PARAM, "Neznáme platidlo");
        if (name[0] == 's') { snprintf(P.pay_name[n], sizeof P.pay_name[n], "%s", f1); P.pay_type[n] = atoi(f2); }
        else sprintf(r, "%d\t%s\t%d", n, P.pay_name[n], P.pay_type[n]);
    } else if (!strcmp(name, "getData")) {
        switch (n) {
            case 31: strcpy(r, "EFOX 2.00 (stand-in)"); break;
            case 46: sprintf(r, "%d", P.cnt_docs); break;
            case 41: sprintf(r, "%d", P.cnt_in); break;
            case 42: sprintf(r, "%d", P.cnt_out); break;
            case 50: sprintf(r, "%d", P.cnt_inv); break;
            case 2: fmt_amount(P.day_total, r); break;
            case 8: fmt_amount(P.in_total, r); break;
            case 9: fmt_amount(P.out_total, r); break;
            case 3: fmt_amount(P.grand, r); break;
            default: strcpy(r, "0");
        }
    } else if (!strcmp(name, "getTotalizer")) {
        int alias = atoi(f2);
        fmt_amount(alias == 16 ? P.inv_pos : alias == 18 ? P.inv_neg : 0, r);
    } else if (!strcmp(name, "getLastRegisteredReceiptInfo")) {
        if (P.nreg == 0) strcpy(r, "\t0\t0\t\t\t\t0\t");
        else {
            Registered *g = &P.reg[P.nreg - 1];
            fmt_date(g->when, "%d%m%Y%H%M%S", a, sizeof a);
            snprintf(r, 1024, "%s\t%d\t1\t%s\t%s\t%s\t0\t", a, g->number, g->uid, g->okp, g->pkp);
        }
    } else if (!strcmp(name, "getTransactionStatus")) {
        int status = 1;
        for (int i = 0; i < P.ntr; i++) if (!strcmp(P.tr[i].id, params ? params : "")) status = P.tr[i].status;
        snprintf(r, 1024, "%s\t%d", params ? params : "", status);
    } else if (!strcmp(name, "resetPrinter")) {
        if (P.doc == 1) set_transaction(P.doc_tid, 3);
        P.doc = 0;
    } else if (!strcmp(name, "beginTraining") || !strcmp(name, "endTraining")) {
        if (P.doc) return fail(E_DOCOPEN, "Doklad je otvorený");
        P.training = name[0] == 'b';
    } else if (!strcmp(name, "printXReport") || !strcmp(name, "printZReport")) {
        if (P.doc) return fail(E_DOCOPEN, "Doklad je otvorený");
        if (name[5] == 'X') { day_report("X-SÚHRN (PRIEBEŽNÁ UZÁVIERKA)"); return 0; }
        if (!P.day_open) return fail(E_NODAY, "Nie je otvorený obchodný deň");
        day_report("Z-SÚHRN (DENNÁ UZÁVIERKA)");
        P.cnt_docs = P.cnt_in = P.cnt_out = P.cnt_inv = 0;
        P.day_total = P.in_total = P.out_total = P.inv_pos = P.inv_neg = 0;
        P.day_open = 0; P.last_z = now_printer();
    } else if (!strcmp(name, "printReport") || !strcmp(name, "printUnsentDataMsgReport")) {
        if (P.doc) return fail(E_DOCOPEN, "Doklad je otvorený");
        time_t from = parse_date(f2), to = parse_date(f3);
        if (from == -1 || to == -1) return fail(E_PARAM, "Chybný rozsah");
        fmt_date(from, "%d.%m.%Y %H:%M", s1, sizeof s1); fmt_date(to, "%d.%m.%Y %H:%M", s2, sizeof s2);
        if (name[5] == 'U') {
            snprintf(line, sizeof line, "\nNEODOSLANÉ DOKLADY\nOd %s do %s\nPočet: 0\n", s1, s2);
            paper(line);
            return 0;
        }
        snprintf(line, sizeof line, "\nINTERVALOVÝ SÚHRN (%s)\nOd %s do %s\n", atoi(f1) == 1 ? "podrobný" : "súhrnný", s1, s2);
        paper(line);
        int count = 0; long sum = 0;
        for (int i = 0; i < P.nreg; i++) {
            Registered *g = &P.reg[i];
            if (g->when < from || g->when > to + 59) continue;
            count++; if (g->type == 1 || g->type == 5) sum += g->total;
            if (atoi(f1) == 1) {
                fmt_amount(g->total, a); fmt_date(g->when, "%d.%m.%Y %H:%M", s1, sizeof s1);
                snprintf(line, sizeof line, "%s  č. %d  %s  %s\n", s1, g->number, doc_name(g->type), a);
                paper(line);
            }
        }
        fmt_amount(sum, a);
        snprintf(line, sizeof line, "Dokladov: %d\nObrat: %s\n", count, a);
        paper(line);
    } else if (!strcmp(name, "printDuplicateReceipt")) {
        if (P.doc) return fail(E_DOCOPEN, "Doklad je otvorený");
        if (!P.last_doc[0]) return fail(E_NONE, "Žiadny doklad na duplikát");
        paper("\n*** DUPLIKÁT ***");
        paper(P.last_doc);
    } else if (!strcmp(name, "printRecCash")) {
        if (P.doc != 1 || (P.doc_type != 3 && P.doc_type != 4)) return fail(E_NODOC, "Nie je otvorený vklad ani výber");
        P.doc_cash = parse_amount(f0);
    } else if (!strcmp(name, "openDrawer")) {
        snprintf(line, sizeof line, "[ZÁSUVKA %d otvorená]\n", n); paper(line);
    } else if (!strcmp(name, "soundImmediate")) {
        paper("[PÍPNUTIE]\n");
    } else if (!strcmp(name, "clearDisplay")) {
        snprintf(line, sizeof line, n == 0 ? "[DISPLEJ vymazaný]\n" : "[DISPLEJ riadok %d vymazaný]\n", n); paper(line);
    } else if (!strcmp(name, "displayTextAt")) {
        if (n == 0 && atoi(f1) == 0) {
            fmt_date(now_printer(), "%d.%m.%Y %H:%M", a, sizeof a);
            snprintf(line, sizeof line, "[DISPLEJ dátum a čas: %s]\n", a);
        } else snprintf(line, sizeof line, "[DISPLEJ riadok %d, stĺpec %d: %s]\n", n, atoi(f1), f2);
        paper(line);
    } else if (!strcmp(name, "getFirmwareUpdateRequest")) {
        strcpy(r, "0\t\t\t0");
    } else if (!strcmp(name, "gIR")) {
        sprintf(r, "%d\t0\t\t\t\t0", n);
    } else if (strcmp(name, "setFontAttribute") && strcmp(name, "updateFirmware") &&
               strcmp(name, "deferFirmwareUpdateRequest") && strcmp(name, "aIR")) {
        return fail(E_UNKNOWN, "Neznámy príkaz");
    }
    return 0;
}

int SendCommand(int h, const char *name, const char *params) {
    if (!valid(h)) return E_HANDLE;
    char r[sizeof P.response] = "";
    int result = command(name ? name : "", params, r);
    if (result == 0) snprintf(P.response, sizeof P.response, "%s", r);
    return result;
}
