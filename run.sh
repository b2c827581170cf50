#!/usr/bin/env bash
# ./run.sh test: builds everything and runs the tests. ./run.sh start: builds and starts the
# installer with the stand-ins from stubs/ (EXCEL_STUB=32, 64 or none says which Excel is installed).
set -euo pipefail
cd "$(dirname "$0")"
here=$PWD run=$PWD/.run out=$PWD/src/bin/Debug/net48
mkdir -p "$run/www/x86" "$run/www/x64"
dotnet build -nologo -v q src
sed -i -e 's|https://installer-info.example/xlsocmjson|http://127.0.0.1:8731/info.json|' \
    -e 's|https://go.microsoft.com/fwlink/?LinkId=746572|http://127.0.0.1:8731/dotNetFx40_Full_setup.exe|' \
    "$out/izaRSSWebinstaller.exe.config"
dotnet build -nologo -v q stubs/COM -o "$out"
dotnet build -nologo -v q stubs/DotNetSetup -o "$run/DotNetSetup"
dotnet build -nologo -v q stubs/AddinSetup -o "$run/AddinSetup"
gcc -shared -fPIC -o "$out/libkernel32.so" stubs/kernel32.c
# Mono names another Mono process after its executable: a copy named after the program runs it,
# so that its process bears the program's name, as on Windows.
cp "$(readlink -f "$(command -v mono)")" "$out/izaRSSWebinstaller"
cp stubs/www/info.json "$run/www/"
cp "$run/DotNetSetup/DotNetSetup.exe" "$run/www/dotNetFx40_Full_setup.exe"
cp "$run/AddinSetup/AddinSetup.exe" "$run/www/x86/izaRSS_setup_x86.exe"
cp "$run/AddinSetup/AddinSetup.exe" "$run/www/x64/izaRSS_setup_x64.exe"

python3 -m http.server 8731 --bind 127.0.0.1 --directory "$run/www" & server=$!
xvfb=
trap 'kill $server $xvfb 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
    Xvfb :73 -screen 0 1024x768x24 & xvfb=$!
    export DISPLAY=:73
    until [ -e /tmp/.X11-unix/X73 ]; do sleep 0.2; done
fi
until (exec 3<>/dev/tcp/127.0.0.1/8731) 2>/dev/null; do sleep 0.2; done
export MONO_IOMAP=all PATH=$here/stubs/commands:$PATH EXCEL_STUB=${EXCEL_STUB:-64}

case "${1:-}" in
test)
    dotnet build -nologo -v q tests
    cp "$out/libkernel32.so" "$out/izaRSSWebinstaller" tests/bin/Debug/net48/
    MONO_REGISTRY_PATH=$(mktemp -d) TMPDIR=$(mktemp -d) \
        mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
        tests/bin/Debug/net48/Tests.dll -noshadow "${@:2}" ;;
start)
    MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-$run/registry} "$out/izaRSSWebinstaller" "$out/izaRSSWebinstaller.exe" ;;
*)
    echo "usage: ./run.sh test|start" >&2; exit 2 ;;
esac
