#!/usr/bin/env bash
# Builds the tests and runs them in an Xvfb display of their own; each test starts the program with start.sh.
set -e
cd "$(dirname "$0")"
dotnet build tests -o tests/bin -v q --nologo
xvfb-run -a mono tests/bin/UpgradeVersion.Tests.exe
