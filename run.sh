#!/usr/bin/env bash
# Installs, builds and starts what BranoDex and BeldaVan need on Debian, then runs the tests or a program.
#   bash run.sh test                 install, build, start, fresh database, run the tests
#   bash run.sh start                install, build, start (keeps the database)
#   bash run.sh BranoDex 2851        start BranoDex with a policy id
#   bash run.sh BeldaVan "S;2851"    start BeldaVan with S;<id>, U;<id> or I;0
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
MAEX=${ROOT:0:2}/maex          # the programs look for Maex at BaseDirectory.Substring(0, 2) & "\maex"
DATA=$ROOT/stubs/data
PORT=18080 COUNTER=18081
export MONO_IOMAP=all DISPLAY=:99
MONO_RUN=(env LANG=nl_NL.UTF-8 LD_PRELOAD=$ROOT/stubs/kernel32/libkernel32.so http_proxy=http://127.0.0.1:$COUNTER no_proxy=127.0.0.1,localhost mono)
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
build_project() { dotnet build -nologo -v q -clp:ErrorsOnly "$ROOT/$1" "${@:2}"; }

install() {
  command -v mono >/dev/null && command -v Xvfb >/dev/null && command -v pg_ctlcluster >/dev/null && [ -e /usr/lib/x86_64-linux-gnu/odbc/psqlodbcw.so ] && return
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-runtime mono-devel libmono-system-windows-forms4.0-cil \
    libmono-system-data4.0-cil libmono-system-configuration4.0-cil libmono-system-net-http4.0-cil \
    libmono-system-xml-linq4.0-cil libmono-system-runtime-serialization4.0-cil libmono-system-web4.0-cil libgdiplus \
    unixodbc odbc-postgresql postgresql xvfb gcc >/dev/null
}

build() {
  gcc -shared -fPIC -o "$ROOT/stubs/kernel32/libkernel32.so" "$ROOT/stubs/kernel32/kernel32.c"
  for project in 001_BranoDex/src/BranoDex.vbproj 002_BeldaVan/src/BeldaVan.vbproj stubs/Services/Services.vbproj; do
    build_project $project
  done
  build_project stubs/MaexTool/MaexTool.vbproj -o "$MAEX/tools/Notification" -p:AssemblyName=MaexNotifications
  build_project stubs/MaexTool/MaexTool.vbproj -o "$MAEX/tools/MaexMessages" -p:AssemblyName=MaexMessages
  printf '[algemeen]\npostgresql=1\ndsn=maex\n' > "$MAEX/maex.ini"
}

database() {
  local conf=/etc/postgresql/15/main
  grep -q '^host maex maex 127.0.0.1/32 trust' $conf/pg_hba.conf || sed -i '1i host maex maex 127.0.0.1/32 trust' $conf/pg_hba.conf
  pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
  pg_ctlcluster 15 main reload
  printf '[maex]\nDriver=PostgreSQL Unicode\nServername=127.0.0.1\nPort=5432\nDatabase=maex\n' > /etc/odbc.ini
  su postgres -c "psql -qtc \"select 1 from pg_roles where rolname = 'maex'\"" | grep -q 1 || su postgres -c "createuser maex"
  if [ "${1:-}" = fresh ]; then su postgres -c "dropdb --if-exists maex"; fi
  if ! su postgres -c "psql -lqt" | cut -d'|' -f1 | grep -qw maex; then
    su postgres -c "createdb -O maex maex"
    psql -q -h 127.0.0.1 -U maex maex -f "$ROOT/database/maex.sql" -f "$ROOT/database/example.sql"
  fi
}

services() {
  pgrep -x Xvfb >/dev/null || (Xvfb :99 -screen 0 1024x768x16 >/dev/null 2>&1 &)
  local pidfile=$ROOT/stubs/services.pid pid
  pid=$(cat "$pidfile" 2>/dev/null) || true
  if [ -n "$pid" ] && grep -qs Services.exe "/proc/$pid/cmdline"; then kill "$pid"; sleep 0.5; fi
  mkdir -p "$DATA/elements/dossiers" "$DATA/elements/files" "$DATA/welratix"
  nohup "${MONO_RUN[@]}" "$ROOT/stubs/Services/bin/Debug/net48/Services.exe" $PORT $COUNTER "$DATA" maex-koppeling \
    elements-wachtwoord welratix-sleutel welratix-update-sleutel > "$ROOT/stubs/services.log" 2>&1 &
  echo $! > "$pidfile"
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null && return; sleep 0.2; done
  cat "$ROOT/stubs/services.log"; exit 1
}

case "${1:-}" in
  test)
    rm -rf "$ROOT/tests/run"; export SERVICES_DATA=$ROOT/tests/run/data; DATA=$SERVICES_DATA
    install; build; database fresh; services
    build_project tests/Tests.vbproj
    runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
    "${MONO_RUN[@]}" "$runner" "$ROOT/tests/bin/Debug/net48/Tests.dll" -parallel none -noshadow ;;
  start) install; build; database; services ;;
  BranoDex|BeldaVan)
    exe=$ROOT/00$([ "$1" = BranoDex ] && echo 1 || echo 2)_$1/src/bin/Debug/net48/$1.exe
    [ -e "$exe" ] || { install; build; }
    database; services
    cd "$(dirname "$exe")" && "${MONO_RUN[@]}" "$exe" "${@:2}" ;;
  *) sed -n '2,7p' "$0"; exit 2 ;;
esac
