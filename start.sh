#!/usr/bin/env bash
# Builds, starts the stand-ins on this machine and runs the program from its own folder.
# Data (database, lab, mail log) stays in HYPERV_DATA, ~/.hypervthis by default.
set -eu
cd "$(dirname "$0")"
dotnet build HyperVThis.sln -nologo -v q
data=${HYPERV_DATA:-$HOME/.hypervthis}
mkdir -p "$data"
[ -f "$data/lab.xml" ] || cp stubs/System.Management/lab.xml "$data/lab.xml"
export HYPERV_LAB=$data/lab.xml
pids=()
trap 'for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done' EXIT
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 "$data/HyperVThis.db" & pids+=($!)
mono stubs/AnthropicApi/bin/Debug/net48/AnthropicApi.exe 18080 & pids+=($!)
/usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:8025 > "$data/mail.log" 2>&1 & pids+=($!)
echo "Stand-ins: SQL Server 127.0.0.1:1433, AI API http://127.0.0.1:18080/v1/messages, SMTP 127.0.0.1:8025 (mail in $data/mail.log)"
run=(mono HyperVThis11.exe)
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a "${run[@]}")
cd src/bin/Debug/net48
"${run[@]}"
