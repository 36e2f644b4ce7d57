#!/usr/bin/env bash
# Starts SynchroServer with what it needs from stubs/: the SQL Server stand-in holding
# stubs/sample-data.sql, the Notepad stand-in first on PATH, and the watch and send folders that
# src/App.config names. Uses $DISPLAY, or Xvfb where there is none. Closing the program (閉じる)
# stops the stand-in too.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
bin="$top/src/bin/Debug/net48"
dotnet build -nologo -v q "$top/src/SynchroServer.vbproj"
dotnet build -nologo -v q -o "$bin/notepad" "$top/stubs/Notepad/Notepad.vbproj" >/dev/null
"$top/stubs/standin.sh" start "$top/stubs/sample-data.sql"
trap '"$top/stubs/standin.sh" stop' EXIT
mkdir -p /tmp/SynchroServer/watch /tmp/SynchroServer/send
cd "$bin"
program=(env PATH="$bin/notepad:$PATH" LANG=ja_JP.UTF-8 LC_ALL=ja_JP.UTF-8 MONO_IOMAP=all mono SynchroServer.exe)
if [ -n "${DISPLAY:-}" ]; then "${program[@]}"; else xvfb-run -a -s "-screen 0 1280x1024x24" "${program[@]}"; fi
