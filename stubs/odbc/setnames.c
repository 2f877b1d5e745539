/* Stand-in ODBC driver: Debian's MariaDB ODBC driver (libmaodbc.so) with two changes.
   That driver refuses "SET NAMES", which the service sends before every statement, and it
   reads its error texts as UTF-8, so that a text in another character set (the server's
   error about a Chinese value, say) is lost. This library links libmaodbc.so and defines
   only SQLExecDirectW, where "set names X" runs as the three settings that SET NAMES makes,
   and SQLGetDiagRecW, which reads the error text in X. Any other statement, and every other
   ODBC function (found through the link), is libmaodbc.so's own. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <iconv.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <sql.h>
#include <sqlucode.h>

typedef SQLRETURN (*exec_direct_w)(SQLHSTMT, SQLWCHAR *, SQLINTEGER);
typedef SQLRETURN (*get_diag_rec)(SQLSMALLINT, SQLHANDLE, SQLSMALLINT, SQLCHAR *, SQLINTEGER *, SQLCHAR *,
                                  SQLSMALLINT, SQLSMALLINT *);
typedef SQLRETURN (*get_diag_rec_w)(SQLSMALLINT, SQLHANDLE, SQLSMALLINT, SQLWCHAR *, SQLINTEGER *, SQLWCHAR *,
                                    SQLSMALLINT, SQLSMALLINT *);

/* the character set of the last "set names": the server's error texts come in it */
static char charset[64];

SQLRETURN SQL_API SQLExecDirectW(SQLHSTMT statement, SQLWCHAR *text, SQLINTEGER length)
{
    static exec_direct_w driver;
    char sql[256], set[8], names[8], name[64];
    SQLWCHAR wide[256];
    SQLRETURN result;
    int i, end = 0;

    if (!driver)
        driver = (exec_direct_w)dlsym(RTLD_NEXT, "SQLExecDirectW");
    if (length == SQL_NTS)
        for (length = 0; text[length]; length++);
    if (length >= (SQLINTEGER)sizeof sql)
        return driver(statement, text, length);
    for (i = 0; i < length; i++) {
        if (text[i] > 127)
            return driver(statement, text, length);
        sql[i] = (char)text[i];
    }
    sql[length] = 0;
    if (sscanf(sql, " %7s %7s %63[A-Za-z0-9_] %n", set, names, name, &end) < 3 || sql[end]
        || strcasecmp(set, "set") || strcasecmp(names, "names"))
        return driver(statement, text, length);
    snprintf(sql, sizeof sql, "SET character_set_client=%s, character_set_connection=%s, character_set_results=%s",
             name, name, name);
    for (i = 0; sql[i]; i++)
        wide[i] = (SQLWCHAR)sql[i];
    wide[i] = 0;
    result = driver(statement, wide, SQL_NTS);
    if (SQL_SUCCEEDED(result))
        strcpy(charset, name);
    return result;
}

SQLRETURN SQL_API SQLGetDiagRecW(SQLSMALLINT type, SQLHANDLE handle, SQLSMALLINT record, SQLWCHAR *state,
                                 SQLINTEGER *native, SQLWCHAR *message, SQLSMALLINT size, SQLSMALLINT *length)
{
    static get_diag_rec driver;
    static get_diag_rec_w driver_w;
    SQLCHAR state8[6], text[SQL_MAX_MESSAGE_LENGTH];
    SQLWCHAR wide[SQL_MAX_MESSAGE_LENGTH];
    SQLSMALLINT count;
    SQLRETURN result;
    char *in = (char *)text, *out = (char *)wide;
    size_t left, room = sizeof wide;
    iconv_t convert;
    int i;

    if (!driver) {
        driver = (get_diag_rec)dlsym(RTLD_NEXT, "SQLGetDiagRec");
        driver_w = (get_diag_rec_w)dlsym(RTLD_NEXT, "SQLGetDiagRecW");
    }
    if (!charset[0])
        return driver_w(type, handle, record, state, native, message, size, length);
    result = driver(type, handle, record, state8, native, text, sizeof text, &count);
    if (!SQL_SUCCEEDED(result))
        return result;
    convert = iconv_open(*(unsigned short *)"\1" == 1 ? "UTF-16LE" : "UTF-16BE", charset);
    if (convert == (iconv_t)-1)
        return driver_w(type, handle, record, state, native, message, size, length);
    left = strlen((char *)text);
    iconv(convert, &in, &left, &out, &room);
    iconv_close(convert);
    count = (SQLSMALLINT)((out - (char *)wide) / sizeof(SQLWCHAR));
    for (i = 0; state && i < 6; i++)
        state[i] = state8[i];
    if (length)
        *length = count;
    if (message && size > 0) {
        i = count < size ? count : size - 1;
        memcpy(message, wide, i * sizeof(SQLWCHAR));
        message[i] = 0;
    }
    return count < size ? result : SQL_SUCCESS_WITH_INFO;
}
