#!/usr/bin/env bash
# scripts/run.sh test   installs what is missing, starts MariaDB, the stand-ins and a display,
#                       builds everything and runs all the tests.
# scripts/run.sh start  starts the program with the same stand-ins, on the current display or Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$PWD
STATE=/tmp/automator
export AUTOMATOR_MAILDIR=$STATE/mail AUTOMATOR_EXE=$ROOT/src/bin/Debug/net48/Automator.exe
PIDS=()
trap 'kill "${PIDS[@]}" 2>/dev/null || true' EXIT

install() {
  local need=() p
  for p in mono-devel libmono-system-windows-forms4.0-cil libmono-system-web-services4.0-cil \
           xvfb x11-utils mariadb-server python3-aiosmtpd faketime; do
    dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q 'ok installed' || need+=("$p")
  done
  if [ ${#need[@]} -gt 0 ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
  fi
}

database() {
  service mariadb start >/dev/null
  mariadb -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS automator;
CREATE USER IF NOT EXISTS 'automator'@'localhost' IDENTIFIED BY 'automator';
CREATE USER IF NOT EXISTS 'automator'@'127.0.0.1' IDENTIFIED BY 'automator';
GRANT ALL ON automator.* TO 'automator'@'localhost';
GRANT ALL ON automator.* TO 'automator'@'127.0.0.1';
SQL
  if [ -z "$(mariadb -u root -N -e "SHOW TABLES FROM automator LIKE 'Tasks'")" ]; then
    mariadb -u root automator < db/schema.sql
  fi
}

wait_port() {
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.2; done
  echo "nothing listens on port $1" >&2; return 1
}

wait_display() {
  for _ in $(seq 300); do xwininfo -root >/dev/null 2>&1 && return 0; sleep 0.2; done
  echo "display $DISPLAY never answered; see $STATE/xvfb.log" >&2; return 1
}

services() {
  mkdir -p "$STATE"
  pkill -f "stubs/Service/bin/Debug/net10.0/Service.dll" 2>/dev/null || true
  pkill -f "127.0.0.1:8025 -c aiosmtpd" 2>/dev/null || true
  dotnet stubs/Service/bin/Debug/net10.0/Service.dll --port 8731 --files "$STATE/reports" > "$STATE/service.log" 2>&1 &
  PIDS+=($!)
  rm -rf "$AUTOMATOR_MAILDIR"
  # aiosmtpd, its line limit raised: Mono's SmtpClient sends an HTML body as 7bit, unfolded.
  /usr/bin/python3 -c 'import aiosmtpd.smtp, aiosmtpd.main; aiosmtpd.smtp.SMTP.line_length_limit = 1 << 20; aiosmtpd.main.main()' \
    -n -l 127.0.0.1:8025 -c aiosmtpd.handlers.Mailbox "$AUTOMATOR_MAILDIR" > "$STATE/smtp.log" 2>&1 &
  PIDS+=($!)
  if [ -z "${DISPLAY:-}" ]; then
    # -noreset: a client that connects just as the last one leaves is refused while Xvfb resets.
    Xvfb :87 -noreset -screen 0 1024x768x24 > "$STATE/xvfb.log" 2>&1 &
    PIDS+=($!)
    export DISPLAY=:87
    wait_display
  fi
  wait_port 8731 && wait_port 8025
}

install
database
dotnet build stubs/Service -v q -nologo
dotnet build tests -v q -nologo
services
case "${1:-}" in
  test)
    RUNNER=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
    set +e
    mono "$RUNNER" tests/bin/Debug/net48/Automator.Tests.dll | tee "$STATE/tests.log"
    status=${PIPESTATUS[0]}
    awk -F'[:,] *' '/Total:/ { print $2 - $4 - $6 - $8 " passed, " $4 + $6 " failed" }' "$STATE/tests.log"
    exit "$status" ;;
  start)
    mkdir -p "$STATE/work/C:/Lorlevo" "$STATE/OneDrive"
    cd "$STATE/work"
    MONO_IOMAP=all OneDrive="$STATE/OneDrive" mono "$AUTOMATOR_EXE" ;;
  *) echo "usage: scripts/run.sh test|start" >&2; exit 2 ;;
esac
