#!/bin/bash
# One command for this project: ./run.sh test | site | example | start | stop (README.md).
set -e
cd "$(dirname "$0")"
export LANG=en_US.UTF-8 MONO_IOMAP=all
ROOT=$PWD RUN=/tmp/eclipse-run PGBIN=/usr/lib/postgresql/15/bin
PSQL="$PGBIN/psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p 5433 -U postgres"

start_db() {   # PostgreSQL on 127.0.0.1:5433, database eclipse made anew from db/
    mkdir -p $RUN && chmod 777 $RUN
    [ -d $RUN/pg ] || runuser -u postgres -- $PGBIN/initdb -D $RUN/pg -A trust -E UTF8 --no-locale >/dev/null
    runuser -u postgres -- $PGBIN/pg_ctl status -D $RUN/pg >/dev/null ||
        runuser -u postgres -- $PGBIN/pg_ctl -D $RUN/pg -l $RUN/pg.log -w \
            -o "-p 5433 -k $RUN -c listen_addresses=127.0.0.1" start >/dev/null
    $PSQL -d postgres -c "DROP DATABASE IF EXISTS eclipse" -c "CREATE DATABASE eclipse"
    $PSQL -d postgres -c "DO \$\$BEGIN CREATE ROLE eclipse LOGIN PASSWORD 'eclipse'; EXCEPTION WHEN duplicate_object THEN END\$\$"
    $PSQL -d eclipse -c "ALTER DATABASE eclipse OWNER TO eclipse"
    for f in $(ls db/*.sql 2>/dev/null); do $PSQL -d eclipse -U eclipse -f $f; done
}

start() {     # the database, the SQL Server stand-in on 127.0.0.1:14330 and a mail server on :2525
    start_db
    mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 >$RUN/sqlserver.log 2>&1 &
    echo $! >$RUN/sqlserver.pid
    rm -rf $RUN/mail
    /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox $RUN/mail >$RUN/smtp.log 2>&1 &
    echo $! >$RUN/smtp.pid
    for port in 14330 2525; do
        for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
    done
}

start_site() {   # the site on 127.0.0.1:8080: nginx hands it to Mono's ASP.NET (fastcgi-mono-server4 on :9080)
    mkdir -p $RUN/site-tmp
    PATH=$ROOT/stubs:$PATH TMPDIR=$RUN/site-tmp fastcgi-mono-server4 /applications=/:$ROOT/web \
        /socket=tcp:127.0.0.1:9080 >$RUN/site.log 2>&1 &
    echo $! >$RUN/site.pid
    cat >$RUN/nginx.conf <<EOF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        location /session2009/ { root /tmp/eclipse-test/web1; }  # Web1Path: the documents the links name
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME $ROOT/web\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9080;
        }
    }
}
EOF
    nginx -c $RUN/nginx.conf
    for port in 9080 8080; do
        for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
    done
}

stop() {
    for p in sqlserver smtp site nginx; do kill $(cat $RUN/$p.pid 2>/dev/null) 2>/dev/null || true; rm -f $RUN/$p.pid; done
    runuser -u postgres -- $PGBIN/pg_ctl -D $RUN/pg -m fast stop >/dev/null 2>&1 || true
}

example() {   # writes $1 into the example's TempCopyArea and files it through examples/FileDocument
    E=/tmp/eclipse-example
    rm -rf $E && mkdir -p $E/TempCopyArea
    echo "$1, filed by the example on $(date)" >"$E/TempCopyArea/$1"
    $PSQL -d eclipse -U eclipse -c "INSERT INTO Table_DocushareCollection (Title, HandleNum) VALUES ('Gms and JCs', 'Collection-1'),
        ('Senate Action Sheets', 'Collection-2'), ('House Action Sheets', 'Collection-3'), ('Senate Order of the Day', 'Collection-4'),
        ('House Order of the Day', 'Collection-5'), ('House Referral Sheets', 'Collection-6')"
    mono examples/FileDocument/bin/Debug/net48/FileDocument.exe "$1"
}

build() { dotnet build Program.sln -nologo -v q -clp:NoSummary; }

run_tests() {
    mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
        tests/bin/Debug/net48/Tests.dll "$@" | tee $RUN/tests.log
    # the runner's summary as one line: N passed, N failed
    grep -oP 'Total: \d+, Errors: \d+, Failed: \d+, Skipped: \d+' $RUN/tests.log |
        awk -F'[ ,]+' '{print $2-$4-$6-$8 " passed, " $4+$6 " failed"}'
    ! grep -qP 'Total: \d+, Errors: [1-9]|Failed: [1-9]|Total: 0\b' $RUN/tests.log
}

case "$1" in
    # 9>&-: the servers don't inherit the lock
    test) exec 9>/tmp/eclipse-run.lock; flock 9; build; trap stop EXIT; start 9>&-; start_site 9>&-; shift; run_tests "$@" ;;
    site) exec 9>/tmp/eclipse-run.lock; flock 9; build; trap stop EXIT; start 9>&-; start_site 9>&-
        echo "http://127.0.0.1:8080/Reports/measure_indiv.aspx?billtype=SB&billnumber=12 (Ctrl-C stops)"; wait ;;
    example) exec 9>/tmp/eclipse-run.lock; flock 9; build; trap stop EXIT; start 9>&-; example "${2:-JC3.DOC}" ;;
    start) start ;;
    stop) stop ;;
    *) echo "usage: $0 test|site|example|start|stop"; exit 2 ;;
esac
