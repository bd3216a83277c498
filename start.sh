#!/usr/bin/env bash
# Starts the wizard under Mono in Xvfb, with the SQL Server stand-in on 127.0.0.1:14330 and the
# Explorer stand-in on the PATH (see README.md). Set DISPLAY to use a running X server instead.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/DataIntegrationWizard.slnx" -nologo -v q
bin="$root/src/bin/Debug/net48"
mono "$root/stubs/SqlServer/bin/Debug/net48/SqlServer.exe" 14330 &
sql=$!
trap 'kill $sql 2>/dev/null' EXIT
# Mono finds explorer.exe through the PATH only when it is executable, and starts it from the working directory.
chmod +x "$bin/explorer.exe"
export PATH="$bin:$PATH" MONO_IOMAP=all
cd "$bin"
if [ -n "${DISPLAY:-}" ]; then mono DataIntegrationWizard.exe; else xvfb-run -a mono DataIntegrationWizard.exe; fi
