#!/usr/bin/env bash
# Builds the whole suite into bin/ and runs every test project, with what the tests need
# running on this machine: chrony as the upstream time server on 127.0.0.2 and the PRITEVIK
# server stand-in on 127.0.0.1:3778. Run as root (the servers take ports below 1024).
# With arguments, it runs xunit on them alone (a test assembly, then xunit options).
set -u
cd "$(dirname "$0")"
dotnet build ATZServer.sln -nologo -v:q -clp:ErrorsOnly || exit 1

work=$(mktemp -d)
export MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$work/eventlog" MONO_REGISTRY_PATH="$work/registry" PATH="$PWD/stubs:$PATH"
export ATZ_SETTIME_LOG="$work/settime.log" ATZ_PRITEVIK_LOG="$work/pritevik.log" ATZ_LOCKDIR="$work"
printf 'bindaddress 127.0.0.2\nport 123\nlocal stratum 8\nallow 127.0.0.0/8\ncmdport 0\ndriftfile %s/drift\npidfile %s/chronyd.pid\n' "$work" "$work" > "$work/chrony.conf"
chronyd -x -f "$work/chrony.conf"
python3 stubs/pritevik_server.py 127.0.0.1 3778 "$ATZ_PRITEVIK_LOG" & pritevik=$!
sleep 1

status=0
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
# Each assembly's X server takes a display number of its own: the last one's Xvfb may still be
# going away when the next starts.
display=99
xunit() {
  display=$((display + 1))
  timeout 900 xvfb-run -a -n $display mono "$runner" "$@" -parallel none -noshadow | tee -a "$work/results"
  [ "${PIPESTATUS[0]}" = 0 ] || status=1
}
if [ $# -gt 0 ]; then xunit "$@"; else for dll in tests/*/bin/*.Tests.dll; do xunit "$dll"; done; fi

awk -F'[:,] *' '/Total:/ { t += $2; f += $4 + $6 } END { print t - f " passed, " f " failed" }' "$work/results"
NET STOP "ATZ Server.NET Service" >/dev/null; NET STOP "ATZ Server Client.NET" >/dev/null
kill "$pritevik"; kill "$(cat "$work/chronyd.pid")" 2>/dev/null
rm -rf "$work"
exit $status
