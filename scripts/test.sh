#!/bin/bash
# Builds everything and runs the tests under Mono and Xvfb, against a scratch MariaDB server
# (started and loaded when none is running).
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
scripts/scratch-db.sh TCMA 3307
scripts/mail-server.sh
export MONO_IOMAP=all
export PATH="$ROOT/stubs:$PATH"
dotnet build DLL_Setting.slnx
xvfb-run -a dotnet test DLL_Setting.slnx --no-build
