#!/usr/bin/env bash
# The project's two commands:
#   ./redkey.sh test    installs what is missing (Mono, Xvfb), builds everything, runs the tests
#   ./redkey.sh start   builds, starts the stand-ins and the launcher under Mono (on Xvfb without a display)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v matchbox-window-manager >/dev/null || ! command -v xwininfo >/dev/null || ! command -v xdotool >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb x11-utils xdotool matchbox-window-manager >/dev/null
fi
dotnet build RedKey.slnx -nologo -v q
# The launcher runs on a copy of the Mono runtime named after it: other processes then see it as
# "Launcher" too (not "mono-sgen"), as OneRunningInstance's search for a second copy needs.
cp --remove-destination "$(readlink -f "$(command -v mono)")" bin/Launcher

pids=()
cleanup() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; }
trap cleanup EXIT

# start_standin NAME PORT DLL ARGS...: runs a stand-in in the background and waits for its port.
start_standin() {
  local name=$1 port=$2; shift 2
  dotnet "$@" >"bin/$name.log" 2>&1 &
  pids+=($!)
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && return 0; sleep 0.2; done
  echo "$name did not start:"; cat "bin/$name.log"; exit 1
}

case "${1:-}" in
  test)
    data=$(mktemp -d)
    start_standin SqlServer 14330 stubs/SqlServer/bin/SqlServer.dll 14330 "$data"
    # One process per test class: Mono's WinForms now and then leaves a UI thread waiting for ever,
    # which would stall every later test of the process; a class that fails so runs once more.
    failed=0
    for class in $(sed -n 's/^Public Class \([A-Za-z]*Tests\)$/\1/p' tests/Launcher.Tests/*.vb); do
      for try in 1 2; do
        timeout 600 xvfb-run -a dotnet test tests/Launcher.Tests --no-build -nologo --filter "FullyQualifiedName~Launcher.Tests.$class." && break
        [ "$try" = 2 ] && failed=1
      done
    done
    exit $failed
    ;;
  start)
    mkdir -p data
    start_standin SqlServer 14330 stubs/SqlServer/bin/SqlServer.dll 14330 "$PWD/data"
    cd bin
    # On Xvfb a window manager gives the launcher the focus that starts its sign-in.
    if [ -n "${DISPLAY:-}" ]; then ./Launcher Launcher.exe
    else xvfb-run -a -s "-screen 0 1280x800x24" sh -c 'matchbox-window-manager -use_titlebar no & ./Launcher Launcher.exe'; fi
    ;;
  *) echo "usage: $0 test|start"; exit 2 ;;
esac
