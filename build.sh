#!/usr/bin/env bash
# Builds every project of FidelityX.sln; "bash build.sh test" also runs every test project
# against a private MariaDB on 127.0.0.1 and ends with a line "N passed, N failed".
set -u
cd "$(dirname "$0")"
root=$(pwd)

need=()
command -v mono >/dev/null 2>&1 || need+=(mono-devel)
command -v mariadbd >/dev/null 2>&1 || need+=(mariadb-server)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends "${need[@]}" || exit 1
fi
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

dotnet build FidelityX.sln -nologo -v:q || exit 1
[ "${1:-}" = test ] || exit 0

# A private MariaDB, stopped at the end whatever happens.
export FID_DB_DIR=$(mktemp -d /tmp/fid-db.XXXXXX)
export FID_DB_PORT=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
export FID_DB_NAME=fidelity FID_DB_USER=fid FID_DB_PWD=fidpwd
stop_db() { [ -f "$FID_DB_DIR/pid" ] && kill "$(cat "$FID_DB_DIR/pid")" 2>/dev/null; sleep 1; rm -rf "$FID_DB_DIR"; }
trap stop_db EXIT
mariadb-install-db --no-defaults --user=root --datadir="$FID_DB_DIR/data" --auth-root-authentication-method=normal --skip-test-db >"$FID_DB_DIR/install.log" 2>&1 || { cat "$FID_DB_DIR/install.log"; exit 1; }
mariadbd --no-defaults --user=root --datadir="$FID_DB_DIR/data" --socket="$FID_DB_DIR/sock" --port="$FID_DB_PORT" \
  --bind-address=127.0.0.1 --pid-file="$FID_DB_DIR/pid" >"$FID_DB_DIR/server.log" 2>&1 &
for i in $(seq 60); do mariadb-admin --no-defaults --socket="$FID_DB_DIR/sock" -uroot ping >/dev/null 2>&1 && break; sleep 1; done
mariadb --no-defaults --socket="$FID_DB_DIR/sock" -uroot -e "CREATE DATABASE $FID_DB_NAME; CREATE USER '$FID_DB_USER'@'%' IDENTIFIED BY '$FID_DB_PWD'; GRANT ALL ON *.* TO '$FID_DB_USER'@'%';" || exit 1

passed=0; failed=0
for proj in tests/*/*.*proj; do
  log="$FID_DB_DIR/$(basename "$proj").log"
  dotnet test "$proj" --no-build -nologo 2>&1 | tee "$log"
  summary=$(grep -E '(Passed|Failed)! +- +Failed: +[0-9]+, +Passed: +[0-9]+' "$log" | tail -1)
  if [ -z "$summary" ]; then failed=$((failed + 1)); continue; fi
  f=$(sed -E 's/.*Failed: +([0-9]+),.*/\1/' <<<"$summary"); p=$(sed -E 's/.*Passed: +([0-9]+),.*/\1/' <<<"$summary")
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
