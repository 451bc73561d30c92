#!/usr/bin/env bash
# bash run.sh start: the program; bash run.sh test: the tests. Either one installs what is missing,
# builds, and starts the SQL Server stand-in first, stopping it again at the end.
set -euo pipefail
cd "$(dirname "$0")"
case "${1:-}" in
  start) project=src ;;
  test) project=tests ;;
  *) echo "usage: bash run.sh start|test" >&2; exit 2 ;;
esac
packages="mono-devel libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil xvfb xauth gss-ntlmssp"
sudo=$([ "$(id -u)" = 0 ] || echo sudo)
dpkg -s $packages >/dev/null 2>&1 || {
  $sudo apt-get update -qq && $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages
}
dotnet build stubs -v q -nologo
dotnet build $project -v q -nologo
export NTLM_USER_FILE="$PWD/stubs/ntlm-user"
mono stubs/bin/Debug/net48/SqlServerStandIn.exe & standin=$!
trap 'kill $standin' EXIT
for try in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
if [ $project = tests ]; then
  # The hang timeout: a message box that nobody answers must not hold the run.
  timeout 180 xvfb-run -a dotnet test tests --no-build
elif [ -n "${DISPLAY:-}" ]; then
  mono src/bin/Debug/net48/SampleTiTaNClasses.exe
else
  xvfb-run -a mono src/bin/Debug/net48/SampleTiTaNClasses.exe
fi
