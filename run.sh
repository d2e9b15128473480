#!/usr/bin/env bash
# ./run.sh test            installs what is missing, builds, starts the stand-in server, runs the tests
# ./run.sh host ARGS...    builds, starts the stand-in server, runs the example host with ARGS
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD
work=$top/.run                      # scratch: server log, host and test working directory
port=8443

install() {
  local pkgs="mono-devel libmono-system-windows-forms4.0-cil xvfb xauth curl ca-certificates-mono"
  if ! dpkg -s $pkgs >/dev/null 2>&1; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $pkgs
  fi
}

build() {
  dotnet build EdxWorldBank.slnx -v q -nologo
}

# Starts the World Bank stand-in on localhost with a certificate Mono trusts, and points the code at it.
start_server() {
  mkdir -p "$work"
  cert-sync --user stubs/WorldBankServer/cert.pem >/dev/null
  dotnet stubs/WorldBankServer/bin/Debug/net10.0/WorldBankServer.dll $port stubs/WorldBankServer/cert.pem stubs/WorldBankServer/key.pem >"$work/server.log" 2>&1 &
  server=$!
  disown
  trap 'kill $server 2>/dev/null || true' EXIT
  for _ in $(seq 60); do
    curl -sk "https://localhost:$port/v2/sources?format=json" >/dev/null && break
    sleep 0.5
  done
  kill -0 $server 2>/dev/null || { cat "$work/server.log"; exit 1; }
  export EDX_WORLDBANK_SERVER=localhost:$port/v2
}

case "${1:-}" in
  test)
    install
    build
    start_server
    rm -f "$work/c:\\temp\\all_indicators.json"
    cd "$work"
    xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
      "$top/tests/EdxWorldBank.Tests/bin/Debug/net48/EdxWorldBank.Tests.dll"
    ;;
  host)
    shift
    build >/dev/null
    start_server
    cd "$work"
    if [ -n "${DISPLAY:-}" ]; then x=(); else x=(xvfb-run -a); fi      # a screen of its own when there is none
    "${x[@]}" mono "$top/examples/EdxHost/bin/Debug/net48/EdxHost.exe" "$@"
    ;;
  *)
    sed -n '2,3p' "$0"; exit 2 ;;
esac
