#!/usr/bin/env bash
# ./run.sh test   builds everything, stand-ins included, and runs the tests
# ./run.sh start  builds and starts Nico2AreX with the ArecX6 stand-in, on $DISPLAY or on Xvfb
set -e
cd "$(dirname "$0")"
top=$PWD
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a -s "-screen 0 1920x1200x24" "$0" "$@"
fi
case "${1:-start}" in
  test)
    dotnet build tests/Nico2AreX.Tests.vbproj
    out=tests/bin/Debug/net48 ;;
  start)
    dotnet build src/Nico2AreX.vbproj
    out=src/bin/Debug ;;
  *) echo "usage: $0 test|start" >&2; exit 2 ;;
esac
export MONO_IOMAP=all LD_PRELOAD="$top/$out/libuser32.so" ComSpec="$top/stubs/cmd" PATH="$top/stubs:$PATH"
port=${ARECX6_PORT:-8090}
export ARECX6_URL="http://127.0.0.1:$port/"
python3 -m http.server --bind 127.0.0.1 "$port" --directory stubs/arecx6 >/dev/null 2>&1 &
server=$!
trap 'kill $server' EXIT
if [ "$1" = test ]; then
  dotnet test tests/Nico2AreX.Tests.vbproj --no-build --blame-hang-timeout 5m
else
  cd "$out" && mono Nico2AreX.exe
fi
