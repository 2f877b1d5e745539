/* Stand-in ODBC driver: Debian's MariaDB ODBC driver (libmaodbc.so) with three changes.
   That driver refuses "SET NAMES", which the service sends before every statement, it
   reads its error texts as UTF-8, so that a text in another character set (the server's
   error about a Chinese value, say) is lost, and it garbles or refuses a Unicode parameter
   in such a character set (李四 in gb2312: "Memory allocation error"). This library links
   libmaodbc.so and defines only SQLExecDirectW, where "set names X" runs as the three
   settings that SET NAMES makes, SQLGetDiagRecW, which reads the error text in X,
   SQLBindParameter, which converts a Unicode input parameter into X itself and binds it as
   text in X, and SQLFreeHandle, which frees those converted parameters with their statement.
   Any other statement, and every other ODBC function (found through the link), is
   libmaodbc.so's own. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <iconv.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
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

typedef SQLRETURN (*bind_parameter)(SQLHSTMT, SQLUSMALLINT, SQLSMALLINT, SQLSMALLINT, SQLSMALLINT, SQLULEN,
                                    SQLSMALLINT, SQLPOINTER, SQLLEN, SQLLEN *);
typedef SQLRETURN (*free_handle)(SQLSMALLINT, SQLHANDLE);

/* the parameters that SQLBindParameter converted, bound until their statement is freed or the parameter is bound anew */
struct converted {
    SQLHSTMT statement;
    SQLUSMALLINT number;
    SQLLEN length;
    struct converted *next;
    char text[];
};
static struct converted *converted;
static pthread_mutex_t converted_lock = PTHREAD_MUTEX_INITIALIZER;

/* frees the converted parameter number of statement, or all of its parameters where number is 0 */
static void forget(SQLHSTMT statement, SQLUSMALLINT number)
{
    struct converted **p, *gone;

    pthread_mutex_lock(&converted_lock);
    for (p = &converted; *p;)
        if ((*p)->statement == statement && (!number || (*p)->number == number)) {
            gone = *p;
            *p = gone->next;
            free(gone);
        } else
            p = &(*p)->next;
    pthread_mutex_unlock(&converted_lock);
}

SQLRETURN SQL_API SQLBindParameter(SQLHSTMT statement, SQLUSMALLINT number, SQLSMALLINT io, SQLSMALLINT c_type,
                                   SQLSMALLINT sql_type, SQLULEN size, SQLSMALLINT digits, SQLPOINTER value,
                                   SQLLEN buffer, SQLLEN *indicator)
{
    static bind_parameter driver;
    struct converted *p;
    SQLLEN length;
    char *in = value, *out;
    size_t left, room;
    iconv_t convert;

    if (!driver)
        driver = (bind_parameter)dlsym(RTLD_NEXT, "SQLBindParameter");
    forget(statement, number);
    if (c_type != SQL_C_WCHAR || io != SQL_PARAM_INPUT || !charset[0] || !value || !indicator
        || (*indicator < 0 && *indicator != SQL_NTS))
        return driver(statement, number, io, c_type, sql_type, size, digits, value, buffer, indicator);
    length = *indicator;
    if (length == SQL_NTS)
        for (length = 0; ((SQLWCHAR *)value)[length / sizeof(SQLWCHAR)]; length += sizeof(SQLWCHAR));
    /* four bytes a UTF-16 unit is room enough in any character set */
    room = (size_t)length * 2 + 1;
    p = malloc(sizeof *p + room);
    convert = iconv_open(charset, *(unsigned short *)"\1" == 1 ? "UTF-16LE" : "UTF-16BE");
    if (!p || convert == (iconv_t)-1) {
        free(p);
        return driver(statement, number, io, c_type, sql_type, size, digits, value, buffer, indicator);
    }
    out = p->text;
    left = (size_t)length;
    if (iconv(convert, &in, &left, &out, &room) == (size_t)-1) {
        iconv_close(convert);
        free(p);
        return driver(statement, number, io, c_type, sql_type, size, digits, value, buffer, indicator);
    }
    iconv_close(convert);
    p->statement = statement;
    p->number = number;
    p->length = out - p->text;
    *out = 0;
    pthread_mutex_lock(&converted_lock);
    p->next = converted;
    converted = p;
    pthread_mutex_unlock(&converted_lock);
    return driver(statement, number, io, SQL_C_CHAR, sql_type, size, digits, p->text, p->length + 1, &p->length);
}

SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE handle)
{
    static free_handle driver;

    if (!driver)
        driver = (free_handle)dlsym(RTLD_NEXT, "SQLFreeHandle");
    if (type == SQL_HANDLE_STMT)
        forget(handle, 0);
    return driver(type, handle);
}
