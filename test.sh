#!/usr/bin/env bash
# Builds everything and runs all tests: installs Mono, Xvfb, MariaDB and PostgreSQL from Debian's
# packages where missing, starts both database servers, then runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v mariadbd >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb mariadb-server postgresql >/dev/null
fi
service mariadb start >/dev/null
service postgresql start >/dev/null
export MONO_IOMAP=all
xvfb-run -a dotnet test CalteRen.slnx
