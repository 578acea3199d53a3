/* Stand-in for the Windows "Microsoft Text-Treiber (*.txt; *.csv)" ODBC driver, used only because that
 * driver is a Windows DLL and cannot be had under Mono/Linux. A small unixODBC driver (ANSI entry points;
 * unixODBC maps the W calls of System.Data.Odbc onto them): dbq names a folder, each file in it is a table
 * named by its file name (lrpcoi.csv), the first line holds the column names, fields are comma-separated
 * with CSV double quotes. The files a statement names are loaded into an in-memory SQLite database (all
 * columns TEXT, empty field = NULL) and SQLite runs the SQL; every column comes back as SQL_VARCHAR. */
#include <ctype.h>
#include <dirent.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sql.h>
#include <sqlext.h>
#include <sqlite3.h>

typedef struct { char state[6], msg[600]; } Diag;           /* first member of every handle */
typedef struct { Diag d; sqlite3 *db; char dir[4096]; } Dbc;
typedef struct { Diag d; Dbc *c; sqlite3_stmt *st; int row, done, gcol, gstarted; size_t goff; } Stmt;

static SQLRETURN err(void *h, const char *state, const char *fmt, ...)
{
    Diag *d = h;
    va_list a;
    va_start(a, fmt);
    snprintf(d->state, sizeof d->state, "%s", state);
    vsnprintf(d->msg + 14, sizeof d->msg - 14, fmt, a);
    memcpy(d->msg, "[Text driver] ", 14);
    va_end(a);
    return SQL_ERROR;
}
static void clr(void *h) { ((Diag *)h)->state[0] = 0; }

/* Copies s to an ODBC string buffer; returns SQL_SUCCESS_WITH_INFO when it had to cut. */
static SQLRETURN outstr(const char *s, SQLPOINTER buf, SQLLEN len, SQLSMALLINT *lenp)
{
    size_t n = strlen(s);
    if (lenp) *lenp = (SQLSMALLINT)n;
    if (buf && len > 0) { size_t k = n < (size_t)len - 1 ? n : (size_t)len - 1; memcpy(buf, s, k); ((char *)buf)[k] = 0; }
    return (buf && (SQLLEN)n >= len) ? SQL_SUCCESS_WITH_INFO : SQL_SUCCESS;
}

/* ---------- handles ---------- */
SQLRETURN SQL_API SQLAllocHandle(SQLSMALLINT type, SQLHANDLE in, SQLHANDLE *out)
{
    size_t sz = type == SQL_HANDLE_ENV ? sizeof(Diag) : type == SQL_HANDLE_DBC ? sizeof(Dbc) : sizeof(Stmt);
    if (type != SQL_HANDLE_ENV && type != SQL_HANDLE_DBC && type != SQL_HANDLE_STMT) return SQL_ERROR;
    if (!(*out = calloc(1, sz))) return SQL_ERROR;
    if (type == SQL_HANDLE_STMT) ((Stmt *)*out)->c = in;
    return SQL_SUCCESS;
}
static void closecur(Stmt *s) { sqlite3_finalize(s->st); s->st = NULL; s->row = s->done = 0; s->gcol = -1; }
/* Calls between entry points go through static functions: a plain call would reach the driver manager's
 * symbol of the same name. */
static SQLRETURN freehandle(SQLSMALLINT type, SQLHANDLE h)
{
    if (type == SQL_HANDLE_STMT) closecur(h);
    if (type == SQL_HANDLE_DBC && ((Dbc *)h)->db) sqlite3_close(((Dbc *)h)->db);
    free(h);
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE h) { return freehandle(type, h); }
SQLRETURN SQL_API SQLFreeStmt(SQLHSTMT h, SQLUSMALLINT opt)
{
    if (opt == SQL_DROP) return freehandle(SQL_HANDLE_STMT, h);
    if (opt == SQL_CLOSE) closecur(h);
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLSetEnvAttr(SQLHENV h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l) { return SQL_SUCCESS; }
SQLRETURN SQL_API SQLSetConnectAttr(SQLHDBC h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l) { return SQL_SUCCESS; }
SQLRETURN SQL_API SQLSetStmtAttr(SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l) { return SQL_SUCCESS; }
SQLRETURN SQL_API SQLGetConnectAttr(SQLHDBC h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER bl, SQLINTEGER *l)
{
    if (v) *(SQLUINTEGER *)v = a == SQL_ATTR_AUTOCOMMIT ? SQL_AUTOCOMMIT_ON : 0;
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLGetStmtAttr(SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER bl, SQLINTEGER *l)
{   /* descriptor handles are asked for by the driver manager; the statement stands for them */
    if (v) *(SQLPOINTER *)v = (a >= SQL_ATTR_APP_ROW_DESC && a <= SQL_ATTR_IMP_PARAM_DESC) ? h : NULL;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetDiagRec(SQLSMALLINT type, SQLHANDLE h, SQLSMALLINT rec, SQLCHAR *state, SQLINTEGER *native,
                                SQLCHAR *msg, SQLSMALLINT len, SQLSMALLINT *lenp)
{
    Diag *d = h;
    if (!d || rec != 1 || !d->state[0]) return SQL_NO_DATA;
    if (state) memcpy(state, d->state, 6);
    if (native) *native = 0;
    return outstr(d->msg, msg, len, lenp);
}
SQLRETURN SQL_API SQLGetDiagField(SQLSMALLINT type, SQLHANDLE h, SQLSMALLINT rec, SQLSMALLINT id, SQLPOINTER v,
                                  SQLSMALLINT len, SQLSMALLINT *lenp)
{   /* unixODBC takes a driver's errors only when it has this; it reads them with SQLGetDiagRec */
    if (id != SQL_DIAG_NUMBER) return SQL_NO_DATA;
    *(SQLINTEGER *)v = ((Diag *)h)->state[0] != 0;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetInfo(SQLHDBC h, SQLUSMALLINT type, SQLPOINTER v, SQLSMALLINT len, SQLSMALLINT *lenp)
{   /* the two the driver manager and System.Data.Odbc ask for */
    if (type == SQL_DRIVER_ODBC_VER) return outstr("03.00", v, len, lenp);
    if (type == SQL_DRIVER_NAME) return outstr("libtextodbc.so", v, len, lenp);
    return err(h, "HY096", "Information type %d not supported", type);
}

/* ---------- connecting: dbq=<folder> ---------- */
SQLRETURN SQL_API SQLDriverConnect(SQLHDBC h, SQLHWND w, SQLCHAR *in, SQLSMALLINT inlen, SQLCHAR *out,
                                   SQLSMALLINT outlen, SQLSMALLINT *outlenp, SQLUSMALLINT compl)
{
    Dbc *c = h;
    char cs[8192], *p, *q;
    DIR *dp;
    clr(c);
    snprintf(cs, sizeof cs, "%.*s", inlen == SQL_NTS ? (int)strlen((char *)in) : inlen, (char *)in);
    for (p = cs; *p; p = q + (*q != 0)) {                        /* key=value;key={value};... */
        while (*p == ' ' || *p == ';') p++;
        char *eq = strchr(p, '=');
        if (!eq) break;
        char *v = eq + 1;
        if (*v == '{') { v++; q = v + strcspn(v, "}"); if (*q) *q++ = 0; q += strcspn(q, ";"); }
        else { q = v + strcspn(v, ";"); }
        char sep = *q; *q = 0;
        if (eq - p == 3 && !strncasecmp(p, "dbq", 3)) snprintf(c->dir, sizeof c->dir, "%s", v);
        *q = sep;
    }
    for (p = c->dir; *p; p++) if (*p == '\\') *p = '/';
    for (size_t n = strlen(c->dir); n > 1 && c->dir[n - 1] == '/'; n--) c->dir[n - 1] = 0;
    if (!c->dir[0] || !(dp = opendir(c->dir))) return err(c, "08001", "Folder not found: '%s'", c->dir);
    closedir(dp);
    if (sqlite3_open(":memory:", &c->db) != SQLITE_OK) return err(c, "HY001", "Cannot open SQLite");
    if (out) outstr(cs, out, outlen, outlenp);
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLDisconnect(SQLHDBC h)
{
    Dbc *c = h;
    sqlite3_close(c->db); c->db = NULL;
    return SQL_SUCCESS;
}

/* ---------- loading a file as a table ---------- */
/* Reads one CSV field starting at *pp; returns it (NUL-terminated, in place) or NULL when empty. */
static char *field(char **pp, int *eol)
{
    char *p = *pp, *o = p, *start = p;
    if (*p == '"') {
        for (p++; *p; p++) {
            if (*p == '"') { if (p[1] == '"') p++; else { p++; break; } }
            *o++ = *p;
        }
    }
    while (*p && *p != ',' && *p != '\n' && *p != '\r') *o++ = *p++;
    *eol = *p != ',';
    if (*p == '\r' && p[1] == '\n') p++;
    if (*p) p++;
    *o = 0; *pp = p;
    return *start ? start : NULL;
}
static char *quoteid(const char *s)                          /* "name" with inner quotes doubled */
{
    char *r = malloc(strlen(s) * 2 + 3), *o = r;
    for (*o++ = '"'; *s; s++) { if (*s == '"') *o++ = '"'; *o++ = *s; }
    *o++ = '"'; *o = 0;
    return r;
}
static int loadtable(Stmt *s, const char *name)
{
    Dbc *c = s->c;
    char path[8400], *buf, *p, *q, *sql, *tq = quoteid(name);
    int n = 0, eol = 0, rc = 0, i;
    sqlite3_stmt *ins = NULL;
    snprintf(path, sizeof path, "%s/%s", c->dir, name);
    FILE *f = fopen(path, "rb");
    if (!f) { free(tq); err(s, "42S02", "Cannot open %s", path); return -1; }
    fseek(f, 0, SEEK_END); long sz = ftell(f); rewind(f);
    buf = malloc(sz + 1); sz = fread(buf, 1, sz, f); buf[sz] = 0; fclose(f);
    p = buf + (!strncmp(buf, "\xEF\xBB\xBF", 3) ? 3 : 0);
    size_t cap = 64 + strlen(tq); sql = malloc(cap); strcpy(sql, "CREATE TABLE "); strcat(sql, tq); strcat(sql, " (");
    while (*p && !eol) {                                      /* header line */
        char *h = field(&p, &eol), nm[32];
        if (!h) { snprintf(nm, sizeof nm, "F%d", n + 1); h = nm; }
        while (isspace((unsigned char)*h)) h++;
        for (q = h + strlen(h); q > h && isspace((unsigned char)q[-1]); ) *--q = 0;
        char *qi = quoteid(h);
        sql = realloc(sql, cap += strlen(qi) + 8);
        strcat(strcat(strcat(sql, n ? ", " : ""), qi), " TEXT");
        free(qi); n++;
    }
    strcat(sql, ")");
    if (n == 0 || sqlite3_exec(c->db, sql, NULL, NULL, NULL) != SQLITE_OK) rc = -1;
    free(sql);
    if (!rc) {
        sql = malloc(strlen(tq) + 32 + 2 * n);
        strcat(strcat(strcpy(sql, "INSERT INTO "), tq), " VALUES (");
        for (i = 0; i < n; i++) strcat(sql, i ? ",?" : "?");
        strcat(sql, ")");
        sqlite3_exec(c->db, "BEGIN", NULL, NULL, NULL);
        rc = sqlite3_prepare_v2(c->db, sql, -1, &ins, NULL) == SQLITE_OK ? 0 : -1;
        free(sql);
        while (!rc && *p) {
            if (*p == '\n' || *p == '\r') { p++; continue; }     /* blank line */
            for (i = 0, eol = 0; !eol; i++) {
                char *v = field(&p, &eol);
                if (i < n) sqlite3_bind_text(ins, i + 1, v, -1, SQLITE_STATIC);
            }
            for (; i < n; i++) sqlite3_bind_null(ins, i + 1);
            if (sqlite3_step(ins) != SQLITE_DONE) rc = -1;
            sqlite3_reset(ins);
        }
        sqlite3_finalize(ins);
        sqlite3_exec(c->db, rc ? "ROLLBACK" : "COMMIT", NULL, NULL, NULL);
    }
    if (rc) err(s, "HY000", "Cannot load %s: %s", name, sqlite3_errmsg(c->db));
    free(buf); free(tq);
    return rc;
}

/* Finds the file in the folder whose name matches w (any case); copies its real name to out. */
static int findfile(Dbc *c, const char *w, size_t wl, char *out)
{
    DIR *dp = opendir(c->dir);
    struct dirent *e;
    int found = 0;
    while (dp && !found && (e = readdir(dp)))
        if (e->d_name[0] != '.' && strlen(e->d_name) == wl && !strncasecmp(e->d_name, w, wl))
            strcpy(out, e->d_name), found = 1;
    if (dp) closedir(dp);
    return found;
}

/* Copies the SQL, turning every word or quoted name that names a file of the folder into a quoted
 * table name, and loads those files not loaded yet. */
static char *rewrite(Stmt *s, const char *sql)
{
    size_t cap = strlen(sql) * 2 + 64, o = 0;
    char *r = malloc(cap), name[1024];
    const char *p = sql;
    while (*p) {
        const char *t = p, *w = p;                               /* token, and the name in it */
        size_t wl = 0;
        if (*p == '\'') {                                        /* string literal: copied as is */
            for (p++; *p && !(*p == '\'' && p[1] != '\''); p++) if (*p == '\'') p++;
            if (*p) p++;
        } else if (*p == '"' || *p == '[' || *p == '`') {        /* quoted name */
            char close = *p == '[' ? ']' : *p;
            w = ++p; while (*p && *p != close) p++;
            wl = p - w;
            if (*p) p++;
        } else if (isalnum((unsigned char)*p) || *p == '_' || (unsigned char)*p >= 0x80) {
            while (isalnum((unsigned char)*p) || (*p && strchr("_.$#", *p)) || (unsigned char)*p >= 0x80) p++;
            wl = p - w;
        } else p++;
        if (o + (p - t) + 8 + 2 * sizeof name > cap) r = realloc(r, cap = cap * 2 + (p - t) + 2 * sizeof name);
        if (wl && wl < sizeof name && findfile(s->c, w, wl, name)) {
            sqlite3_stmt *q;
            int have;
            sqlite3_prepare_v2(s->c->db, "SELECT 1 FROM sqlite_master WHERE type='table' AND name=?", -1, &q, NULL);
            sqlite3_bind_text(q, 1, name, -1, SQLITE_STATIC);
            have = sqlite3_step(q) == SQLITE_ROW;
            sqlite3_finalize(q);
            if (!have && loadtable(s, name)) { free(r); return NULL; }
            char *qi = quoteid(name);
            o += sprintf(r + o, "%s", qi);
            free(qi);
        } else {
            memcpy(r + o, t, p - t); o += p - t;
        }
    }
    r[o] = 0;
    return r;
}

/* ---------- statements ---------- */
SQLRETURN SQL_API SQLExecDirect(SQLHSTMT h, SQLCHAR *text, SQLINTEGER len)
{
    Stmt *s = h;
    char *in = len == SQL_NTS ? strdup((char *)text) : strndup((char *)text, len), *sql;
    int rc;
    clr(s); closecur(s);
    sql = rewrite(s, in);
    free(in);
    if (!sql) return SQL_ERROR;
    rc = sqlite3_prepare_v2(s->c->db, sql, -1, &s->st, NULL);
    free(sql);
    if (rc == SQLITE_OK && s->st) rc = sqlite3_step(s->st);    /* first row fetched now, so errors show here */
    if (rc != SQLITE_ROW && rc != SQLITE_DONE && rc != SQLITE_OK) {
        err(s, "42000", "%s", sqlite3_errmsg(s->c->db));
        closecur(s);
        return SQL_ERROR;
    }
    s->done = rc != SQLITE_ROW;
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLNumResultCols(SQLHSTMT h, SQLSMALLINT *n)
{
    *n = ((Stmt *)h)->st ? sqlite3_column_count(((Stmt *)h)->st) : 0;
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLRowCount(SQLHSTMT h, SQLLEN *n)
{
    Stmt *s = h;
    *n = s->st && sqlite3_column_count(s->st) == 0 ? sqlite3_changes(s->c->db) : -1;
    return SQL_SUCCESS;
}
SQLRETURN SQL_API SQLMoreResults(SQLHSTMT h) { return SQL_NO_DATA; }
SQLRETURN SQL_API SQLFetch(SQLHSTMT h)
{
    Stmt *s = h;
    clr(s);
    if (!s->st || !sqlite3_column_count(s->st)) return err(s, "24000", "Invalid cursor state");
    s->gcol = -1;
    if (s->done) return SQL_NO_DATA;
    if (s->row++ == 0) return SQL_SUCCESS;                      /* the row SQLExecDirect stepped to */
    int rc = sqlite3_step(s->st);
    if (rc == SQLITE_ROW) return SQL_SUCCESS;
    s->done = 1;
    return rc == SQLITE_DONE ? SQL_NO_DATA : err(s, "HY000", "%s", sqlite3_errmsg(s->c->db));
}

static int badcol(Stmt *s, SQLUSMALLINT col) { return !s->st || col < 1 || col > sqlite3_column_count(s->st); }
SQLRETURN SQL_API SQLColAttribute(SQLHSTMT h, SQLUSMALLINT col, SQLUSMALLINT id, SQLPOINTER str, SQLSMALLINT len,
                                  SQLSMALLINT *lenp, SQLLEN *num)
{
    Stmt *s = h;
    SQLLEN v = 0;
    if (id == SQL_DESC_COUNT) v = s->st ? sqlite3_column_count(s->st) : 0;
    else if (badcol(s, col)) return err(s, "07009", "Invalid column number");
    else if (id == SQL_DESC_NAME || id == SQL_DESC_LABEL || id == SQL_DESC_BASE_COLUMN_NAME)
        return outstr(sqlite3_column_name(s->st, col - 1), str, len, lenp);
    else if (id == SQL_DESC_TYPE || id == SQL_DESC_CONCISE_TYPE) v = SQL_VARCHAR;
    else if (id == SQL_DESC_LENGTH || id == SQL_DESC_OCTET_LENGTH || id == SQL_DESC_DISPLAY_SIZE) v = 255;
    else if (id == SQL_DESC_NULLABLE) v = SQL_NULLABLE;
    else if (str && len > 0) return outstr("", str, len, lenp);   /* any other attribute: empty or 0 */
    if (num) *num = v;
    return SQL_SUCCESS;
}

/* UTF-8 to UTF-16LE; a byte that is not valid UTF-8 is taken as Latin-1. Returns the byte count. */
static size_t toutf16(const unsigned char *u, size_t n, SQLWCHAR *w)
{
    size_t i = 0, k = 0;
    while (i < n) {
        unsigned c = u[i], len = c < 0x80 ? 1 : (c >> 5) == 6 ? 2 : (c >> 4) == 14 ? 3 : (c >> 3) == 30 ? 4 : 0, j;
        for (j = 1; len && j < len; j++) if (i + j >= n || (u[i + j] & 0xC0) != 0x80) len = 0;
        if (!len) { c = u[i]; len = 1; }
        else if (len > 1) { c &= 0x3F >> (len - 1); for (j = 1; j < len; j++) c = c << 6 | (u[i + j] & 0x3F); }
        i += len;
        if (c >= 0x10000) { c -= 0x10000; w[k++] = 0xD800 | c >> 10; c = 0xDC00 | (c & 0x3FF); }
        w[k++] = c;
    }
    return k * sizeof(SQLWCHAR);
}
SQLRETURN SQL_API SQLGetData(SQLHSTMT h, SQLUSMALLINT col, SQLSMALLINT ctype, SQLPOINTER buf, SQLLEN len, SQLLEN *ind)
{
    Stmt *s = h;
    clr(s);
    if (badcol(s, col) || s->done || !s->row) return err(s, badcol(s, col) ? "07009" : "24000", "No column value here");
    if (ctype == SQL_C_DEFAULT) ctype = SQL_C_CHAR;
    if (ctype != SQL_C_CHAR && ctype != SQL_C_WCHAR) return err(s, "HY003", "Only character types are supported");
    if (s->gcol != col) s->gcol = col, s->goff = 0, s->gstarted = 0;
    const unsigned char *v = sqlite3_column_text(s->st, col - 1);
    size_t n = sqlite3_column_bytes(s->st, col - 1), unit = ctype == SQL_C_WCHAR ? sizeof(SQLWCHAR) : 1, k;
    if (!v) {
        if (s->gstarted) return SQL_NO_DATA;
        s->gstarted = 1;
        if (!ind) return err(s, "22002", "Indicator variable required but not supplied");
        *ind = SQL_NULL_DATA;
        return SQL_SUCCESS;
    }
    char *data = (char *)v;
    if (unit > 1) { data = malloc((n + 1) * sizeof(SQLWCHAR)); n = toutf16(v, n, (SQLWCHAR *)data); }
    if (s->gstarted && s->goff >= n) { if (unit > 1) free(data); return SQL_NO_DATA; }
    size_t rest = n - s->goff, room = buf && len >= (SQLLEN)unit ? (size_t)len / unit * unit - unit : 0;
    k = rest < room ? rest : room;
    if (buf && len >= (SQLLEN)unit) { memcpy(buf, data + s->goff, k); memset((char *)buf + k, 0, unit); s->gstarted = 1; }
    if (ind) *ind = rest;
    s->goff += k;
    if (unit > 1) free(data);
    if (k < rest) return err(s, "01004", "String data, right truncated"), SQL_SUCCESS_WITH_INFO;
    return SQL_SUCCESS;
}
