/*
 * Stand-in for the "SQL Server" ODBC driver that the program names in its connection strings.
 * SQL Server cannot be had here: this small library hands every ODBC call on to the PostgreSQL
 * ODBC driver (psqlodbcw.so, linked in, so the driver manager finds all other entry points
 * there) and only rewrites the statement text of the two T-SQL constructs that PostgreSQL
 * cannot parse:
 *   WITH (NOLOCK)                   -> removed
 *   CONVERT(VARCHAR(19), x, 120)    -> to_char(x, 'YYYY-MM-DD HH24:MI:SS')
 * The rest of the program's T-SQL is served by functions and operators in schema.sql.
 */
#include <dlfcn.h>
#include <stdlib.h>
#include <sql.h>
#include <sqlucode.h>

#ifndef PSQLODBC
#define PSQLODBC "psqlodbcw.so"
#endif

typedef SQLRETURN (*TekstFn)(SQLHSTMT, SQLWCHAR *, SQLINTEGER);

static SQLINTEGER dlugosc(const SQLWCHAR *s, SQLINTEGER n)
{
    SQLINTEGER i = 0;
    if (n != SQL_NTS) return n;
    while (s[i]) i++;
    return i;
}

/* Case-insensitive match of an ASCII pattern at s[i]. */
static int pasuje(const SQLWCHAR *s, SQLINTEGER n, SQLINTEGER i, const char *wzor)
{
    for (; *wzor; wzor++, i++) {
        SQLWCHAR c;
        if (i >= n) return 0;
        c = s[i];
        if (c >= 'a' && c <= 'z') c -= 32;
        if (c != (SQLWCHAR)*wzor) return 0;
    }
    return 1;
}

static void dopisz(SQLWCHAR *w, SQLINTEGER *k, const char *t)
{
    while (*t) w[(*k)++] = (SQLWCHAR)*t++;
}

/* Returns a new NUL-terminated statement with the rewrites applied. */
static SQLWCHAR *przepisz(const SQLWCHAR *s, SQLINTEGER n)
{
    SQLWCHAR *w = malloc((n * 2 + 64) * sizeof(SQLWCHAR));
    SQLINTEGER i = 0, k = 0, koniecConvert = -1, przecinek = -1;
    while (i < n) {
        if (pasuje(s, n, i, "WITH (NOLOCK)")) {
            i += 13;
            continue;
        }
        if (pasuje(s, n, i, "CONVERT(VARCHAR(19),")) {
            /* find the last top-level comma and the closing parenthesis of CONVERT */
            SQLINTEGER j, glebokosc = 1;
            for (j = i + 20; j < n && glebokosc > 0; j++) {
                if (s[j] == '(') glebokosc++;
                else if (s[j] == ')') glebokosc--;
                else if (s[j] == ',' && glebokosc == 1) przecinek = j;
            }
            if (glebokosc == 0 && przecinek > 0) {
                koniecConvert = j - 1;
                dopisz(w, &k, "to_char(");
                i += 20;
                continue;
            }
        }
        if (i == przecinek && koniecConvert > 0) {
            dopisz(w, &k, ", 'YYYY-MM-DD HH24:MI:SS')");
            i = koniecConvert + 1;
            przecinek = koniecConvert = -1;
            continue;
        }
        w[k++] = s[i++];
    }
    w[k] = 0;
    return w;
}

static SQLRETURN przekaz(const char *nazwa, SQLHSTMT h, SQLWCHAR *tekst, SQLINTEGER n)
{
    static void *psql;
    TekstFn fn;
    SQLWCHAR *nowy;
    SQLRETURN r;
    if (!psql) psql = dlopen(PSQLODBC, RTLD_NOW);
    fn = (TekstFn)dlsym(psql, nazwa);
    if (!tekst) return fn(h, tekst, n);
    nowy = przepisz(tekst, dlugosc(tekst, n));
    r = fn(h, nowy, SQL_NTS);
    free(nowy);
    return r;
}

SQLRETURN SQL_API SQLExecDirectW(SQLHSTMT h, SQLWCHAR *tekst, SQLINTEGER n)
{
    return przekaz("SQLExecDirectW", h, tekst, n);
}

SQLRETURN SQL_API SQLPrepareW(SQLHSTMT h, SQLWCHAR *tekst, SQLINTEGER n)
{
    return przekaz("SQLPrepareW", h, tekst, n);
}
