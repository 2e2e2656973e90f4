#!/bin/bash
# bash run.sh test                   installs what is missing, builds both parts and runs all tests
# bash run.sh start CONFIG [ARGS]    builds the program and starts it in the current folder
set -e
root="$(cd "$(dirname "$0")" && pwd)"

if ! dpkg -s mono-complete xvfb unzip gcc xdotool >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb unzip gcc xdotool >/dev/null
fi

# Mono lacks Kernel32's performance counter: stubs/kernel32.c stands in for it.
mkdir -p "$root/stubs/bin"
gcc -shared -fPIC -O2 -o "$root/stubs/bin/libkernel32.so" "$root/stubs/kernel32.c"
export LD_PRELOAD="$root/stubs/bin/libkernel32.so" MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then
    export DISPLAY=:99
    # A second Xvfb on a display that one already serves just exits.
    Xvfb :99 -nolisten tcp >/dev/null 2>&1 &
    sleep 2
fi

case "$1" in
test)
    dotnet test "$root/BraraNex.slnx"
    ;;
start)
    shift
    for project in 001_BraraNexAvesArchiviaDoc/src stubs/ExcelStub; do
        log="$(dotnet build -nologo "$root/$project")" || { echo "$log" >&2; exit 1; }
    done
    bin="$root/001_BraraNexAvesArchiviaDoc/src/bin/Debug/net48"
    cp "$root/stubs/ExcelStub/bin/Debug/net48/ExcelStub.dll" "$bin/"
    exec mono "$bin/BraraNexAvesArchiviaDoc.exe" "$@"
    ;;
*)
    echo "usage: bash run.sh test | bash run.sh start CONFIG [PASSWORD | @LOCALE]" >&2
    exit 2
    ;;
esac
