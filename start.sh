#!/bin/sh
# Builds and starts the service: MariaDB, the schema, the ODBC stand-in, App.dll,
# fastcgi-mono-server4 and nginx on http://127.0.0.1:8080/Service.asmx.
set -e
cd "$(dirname "$0")"
pgrep -x mariadbd >/dev/null || service mariadb start
mysql --default-character-set=utf8mb4 < src/App_Data/schema.sql

odbc=/usr/lib/$(gcc -print-multiarch)/odbc
gcc -shared -fPIC -o stubs/odbc/libsetnames.so stubs/odbc/setnames.c \
    -Wl,--no-as-needed "$odbc/libmaodbc.so" -Wl,-rpath,"$odbc" -ldl
printf '[MariaDB SetNames]\nDriver=%s\n' "$PWD/stubs/odbc/libsetnames.so" | odbcinst -i -d -r >/dev/null

dotnet build src/App.vbproj -nologo -v q

while pkill -f fastcgi-mono-server4; do sleep 1; done
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >/tmp/brinotia-fastcgi.log 2>&1 &
nginx -p "$PWD" -c nginx.conf -s reload 2>/dev/null || nginx -p "$PWD" -c nginx.conf
for i in $(seq 60); do
    curl -sf "http://127.0.0.1:8080/Service.asmx?wsdl" >/dev/null && exit 0
    sleep 1
done
echo "the service did not answer" >&2
exit 1
