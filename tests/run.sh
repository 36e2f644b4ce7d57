#!/usr/bin/env bash
# Builds SynchroServer and its tests, starts the SQL Server stand-in, and runs the tests under Mono
# and Xvfb with a ja_JP.UTF-8 locale. Extra arguments go to the xunit console runner.
set -uo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
dotnet build -nologo -v q "$top/tests/SynchroServer.Tests/SynchroServer.Tests.vbproj" || exit 1
bin="$top/tests/SynchroServer.Tests/bin/Debug/net48"
# The runner sits beside the program and runs the tests in its own AppDomain (-noappdomain), so the program's
# folder is the runner's and the tests' config is the one ConfigurationManager reads.
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/{xunit.console.exe,*.dll} "$bin/"
cp "$bin/SynchroServer.Tests.dll.config" "$bin/xunit.console.exe.config"
"$top/stubs/standin.sh" start || exit 1
trap '"$top/stubs/standin.sh" stop' EXIT
dotnet build -nologo -v q -o "$bin/notepad" "$top/stubs/Notepad/Notepad.vbproj" >/dev/null || exit 1
PATH="$bin/notepad:$PATH" xvfb-run -a -s "-screen 0 1280x1024x24" env LANG=ja_JP.UTF-8 LC_ALL=ja_JP.UTF-8 MONO_IOMAP=all TZ=UTC \
  bash -c 'openbox >/dev/null 2>&1 & sleep 1; exec "$@"' - timeout -k 10 1800 mono "$bin/xunit.console.exe" "$bin/SynchroServer.Tests.dll" -noappdomain -parallel none "$@" | tee "$bin/xunit.out"
status=${PIPESTATUS[0]}
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$bin/xunit.out" | tail -n 1)
read -r total errors failed skipped < <(echo "$summary" | tr -dc '0-9 ' | tr -s ' ')
echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
exit "$status"
