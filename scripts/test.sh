#!/usr/bin/env bash
# The suite's test command: setup (packages, X, broker, printer, build), then every test under Mono.
set -e
cd "$(dirname "$0")/.."
bash scripts/setup.sh
DISPLAY=:99 MONO_IOMAP=all dotnet test SearchingSmartPrint.slnx --no-build -nologo
