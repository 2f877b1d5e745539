/* Stand-in ODBC driver: Debian's MariaDB ODBC driver (libmaodbc.so) with one change.
   That driver refuses "SET NAMES", which the service sends before every statement.
   This library links libmaodbc.so and defines only SQLExecDirectW: "set names X" runs as
   the three settings that SET NAMES makes; any other statement, and every other ODBC
   function (found through the link), is libmaodbc.so's own. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <sql.h>
#include <sqlucode.h>

typedef SQLRETURN (*exec_direct_w)(SQLHSTMT, SQLWCHAR *, SQLINTEGER);

SQLRETURN SQL_API SQLExecDirectW(SQLHSTMT statement, SQLWCHAR *text, SQLINTEGER length)
{
    static exec_direct_w driver;
    char sql[256], set[8], names[8], charset[64];
    SQLWCHAR wide[256];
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
    if (sscanf(sql, " %7s %7s %63[A-Za-z0-9_] %n", set, names, charset, &end) < 3 || sql[end]
        || strcasecmp(set, "set") || strcasecmp(names, "names"))
        return driver(statement, text, length);
    snprintf(sql, sizeof sql, "SET character_set_client=%s, character_set_connection=%s, character_set_results=%s",
             charset, charset, charset);
    for (i = 0; sql[i]; i++)
        wide[i] = (SQLWCHAR)sql[i];
    wide[i] = 0;
    return driver(statement, wide, SQL_NTS);
}
