#!/usr/bin/env bash
# Builds the whole solution and runs all tests on a clean checkout of a Debian machine:
# installs Mono, Xvfb and libgdiplus when they are missing, starts a throwaway PostgreSQL
# on a local port (not the system one) and runs the tests under Mono with xvfb-run.
set -euo pipefail
cd "$(dirname "$0")"

SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO=sudo
need=""
command -v mono >/dev/null || need="$need mono-devel"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
ls /usr/lib/libgdiplus.so* /usr/lib/*/libgdiplus.so* >/dev/null 2>&1 || need="$need libgdiplus"
if [ -n "$need" ]; then
  $SUDO apt-get update -q
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -q --no-install-recommends $need
fi

# Throwaway PostgreSQL server, removed when the script ends.
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
PGPORT=${TTS_PG_PORT:-54329}
PGTMP=$(mktemp -d /tmp/tts-pg.XXXXXX)
AS=""
if [ "$(id -u)" -eq 0 ]; then chown postgres "$PGTMP"; AS="runuser -u postgres --"; fi
$AS "$PGBIN/initdb" -D "$PGTMP/data" -A trust -U postgres >/dev/null
$AS "$PGBIN/pg_ctl" -D "$PGTMP/data" -l "$PGTMP/log" -w \
  -o "-p $PGPORT -k $PGTMP -c listen_addresses=127.0.0.1" start >/dev/null
trap '$AS "$PGBIN/pg_ctl" -D "$PGTMP/data" -m immediate stop >/dev/null; rm -rf "$PGTMP"' EXIT
export TTS_TEST_SERVER="Host=127.0.0.1;Port=$PGPORT;Username=postgres"

export MONO_IOMAP=all
export XDG_CONFIG_HOME="$PGTMP/config"  # config, log and offline files of the tests
dotnet build TroubleTicketSystem.slnx
xvfb-run -a dotnet test TroubleTicketSystem.slnx --no-build
