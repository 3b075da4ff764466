#!/usr/bin/env bash
# The suite's test command: setup (packages, X, broker, printer, build), then every test under Mono,
# one test project at a time (they share the broker, the registry, the printer and the display).
set -e
cd "$(dirname "$0")/.."
bash scripts/setup.sh
PATH="$PWD/stubs/sc:$PATH" DISPLAY=:99 MONO_IOMAP=all dotnet test SearchingSmartPrint.slnx --no-build -nologo -m:1
