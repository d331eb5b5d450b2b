#!/usr/bin/env bash
# Builds everything, starts the stand-ins on this machine and runs the tests under Mono and Xvfb.
set -eu
cd "$(dirname "$0")/.."
dotnet build HyperVThis.sln -nologo -v q
work=$(mktemp -d)
pids=()
cleanup() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; rm -rf "$work"; }
trap cleanup EXIT
# Licence, logs and user settings of the test run stay in its own folder.
export XDG_CONFIG_HOME=$work/config XDG_DATA_HOME=$work/data
mkdir -p "$XDG_CONFIG_HOME" "$XDG_DATA_HOME"
waitport() { for _ in $(seq 100); do (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.1; done; echo "port $1 did not open"; return 1; }
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 "$work/test.db" > "$work/sql.log" 2>&1 & pids+=($!)
mono stubs/AnthropicApi/bin/Debug/net48/AnthropicApi.exe 18080 > "$work/ai.log" 2>&1 & pids+=($!)
export HYPERV_SMTP_LOG=$work/mail.log
/usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:8025 > "$HYPERV_SMTP_LOG" 2>&1 & pids+=($!)
waitport 14330; waitport 18080; waitport 8025
export HYPERV_SQL="Server=127.0.0.1,14330;Database=HyperVThis;User Id=sa;Password=test;"
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
# -noreset: the settings test's program starts close their displays, and Xvfb refuses connections while it resets.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" \
  mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/HyperVThis11.Tests.dll -parallel none -noshadow "$@"
