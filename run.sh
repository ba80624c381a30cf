#!/usr/bin/env bash
# bash run.sh hosts         names in /etc/hosts, MariaDB on 127.0.0.1:3307, IoT API stand-in (HTTPS) on :8086
# bash run.sh test          the above, an X display, then dotnet test 002_NT530/tests and 001_NT318/tests
# bash run.sh nt530 [args]  the above, builds NT530 and runs it against the device stand-in
# bash run.sh nt318 [args]  the same for NT318, with the device's NT318 reply layout
# Run as root. Background services log to /tmp/nt-*.log; MariaDB keeps its data in
# $NT_DB_DIR (default /tmp/nt-mariadb), the API its devices in /tmp/nt-api-devices.json.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
DB_DIR=${NT_DB_DIR:-/tmp/nt-mariadb}
SOCK=$DB_DIR/mysqld.sock
NAMES="db-host.example iot.example iot.device-platform.example"

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_for() { for _ in $(seq 60); do "$@" && return 0; sleep 0.5; done; echo "timed out: $*" >&2; return 1; }

db_ping() { mariadb-admin --no-defaults --socket="$SOCK" -u "$(id -un)" ping >/dev/null 2>&1; }

hosts() {
  grep -qxF "127.0.0.1 $NAMES" /etc/hosts || echo "127.0.0.1 $NAMES" >> /etc/hosts
  if ! listening 3307; then
    local user; user=$(id -un); [ "$user" = root ] && user=mysql
    mkdir -p "$DB_DIR"
    if [ ! -d "$DB_DIR/data/mysql" ]; then
      mariadb-install-db --no-defaults --user="$user" --datadir="$DB_DIR/data" >/tmp/nt-mariadb-install.log 2>&1
    fi
    [ "$(id -u)" != 0 ] || chown -R mysql:mysql "$DB_DIR"
    setsid mariadbd --no-defaults --user="$user" --datadir="$DB_DIR/data" --port=3307 \
      --bind-address=127.0.0.1 --socket="$SOCK" --pid-file="$DB_DIR/mariadbd.pid" \
      --character-set-server=utf8mb4 >/tmp/nt-mariadb.log 2>&1 < /dev/null &
    wait_for db_ping
  fi
  # The password is the one the NT530 code names in its connection string.
  local pw
  pw=$(grep -o 'Pwd=[^;"]*' 002_NT530/src/Form1.SerialPort.vb | head -n1 | cut -d= -f2-)
  pw=${pw//\'/\'\'}
  local sql="CREATE DATABASE IF NOT EXISTS productionline_test CHARACTER SET utf8mb4;"
  for h in 127.0.0.1 localhost; do
    sql+="CREATE USER IF NOT EXISTS 'db_user'@'$h' IDENTIFIED BY '$pw';"
    sql+="ALTER USER 'db_user'@'$h' IDENTIFIED BY '$pw';"
    sql+="GRANT ALL PRIVILEGES ON productionline_test.* TO 'db_user'@'$h';"
  done
  mariadb --no-defaults --socket="$SOCK" -u "$(id -un)" -e "$sql"
  mariadb --no-defaults --socket="$SOCK" -u "$(id -un)" productionline_test < 002_NT530/src/Database/calibrationtest.sql
  # The tools ask the API over HTTPS: a certificate for its names, trusted by the system and Mono.
  local cert=/tmp/nt-api-cert.pem key=/tmp/nt-api-key.pem trusted=/usr/local/share/ca-certificates/nt-api-stand-in.crt
  if [ ! -s "$cert" ] || [ ! -s "$key" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=iot.example" \
      -addext "subjectAltName=DNS:iot.example,DNS:iot.device-platform.example" \
      -keyout "$key" -out "$cert" >/tmp/nt-api-cert.log 2>&1
  fi
  if ! cmp -s "$cert" "$trusted"; then
    cp "$cert" "$trusted"
    update-ca-certificates >/tmp/nt-api-cert.log 2>&1
  fi
  if ! listening 8086; then
    setsid python3 stubs/api/api.py 8086 /tmp/nt-api-devices.json "$cert" "$key" >/tmp/nt-api.log 2>&1 < /dev/null &
    wait_for listening 8086
  fi
}

display() {
  if [ -z "${DISPLAY:-}" ]; then
    if [ ! -e /tmp/.X11-unix/X99 ]; then
      setsid Xvfb :99 -screen 0 1600x1000x24 >/tmp/nt-xvfb.log 2>&1 < /dev/null &
      wait_for test -e /tmp/.X11-unix/X99
    fi
    export DISPLAY=:99
  fi
}

# start_tool NAME PROJECT FOLDER [device args]: builds the tool, starts the device stand-in with
# the tool's reply layout, and runs the tool in ~/NAME-work, which holds FOLDER/Log.
start_tool() {
  local name=$1 project=$2 folder=$3; shift 3
  dotnet build "$project"
  local exe
  exe=$(ls "$(dirname "$project")"/bin/Debug/net48/*.exe | head -n1)
  local work=${NT_WORK:-$HOME/$name-work}
  mkdir -p "$work/C:/$folder/Log"
  python3 stubs/device/device.py --layout "$name" "$@" >/tmp/nt-device.log 2>&1 &
  DEV_PID=$!
  trap 'kill "$DEV_PID" 2>/dev/null || true' EXIT
  wait_for grep -q '/dev/' /tmp/nt-device.log || cat /tmp/nt-device.log
  local port  # the linked name (e.g. /dev/ttyV0) rather than the raw /dev/pts/N
  port=$(grep -o '/dev/[^ ,;:"]*' /tmp/nt-device.log | sort -u | grep -v '^/dev/pts/' | head -n1 || true)
  echo "Device stand-in is on ${port:-?}: choose that port in the serial-port drop-down." \
       "(device log: /tmp/nt-device.log)"
  cd "$work"
  # File.Exists takes a relative path as written (MONO_IOMAP maps only the other File calls), so
  # once the saved process table exists the form's own "C:\...\CommandSetDic.flx" name links to it.
  [ ! -e "C:/$folder/CommandSetDic.flx" ] || ln -sfn "C:/$folder/CommandSetDic.flx" "C:\\$folder\\CommandSetDic.flx"
  local status=0
  MONO_IOMAP=all mono "$ROOT/$exe" || status=$?
  exit $status
}

# The forms count production dates from 08:00 UTC on 1970-01-01: the line's own time zone.
export TZ=${TZ:-Asia/Shanghai}
case "${1:-}" in
  hosts) hosts ;;
  test)  hosts; display; export MONO_IOMAP=all; dotnet test 002_NT530/tests; exec dotnet test 001_NT318/tests ;;
  nt530) shift; hosts; display; start_tool nt530 002_NT530/src/NT530.vbproj NT2406_Tool "$@" ;;
  nt318) shift; hosts; display; start_tool nt318 001_NT318/src/NT318.csproj NT318_Tool "$@" ;;
  *) echo "usage: bash run.sh hosts | test | nt530 [device args...] | nt318 [device args...]" >&2; exit 2 ;;
esac
