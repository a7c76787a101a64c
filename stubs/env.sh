# Sourced by run.sh and test.sh: builds the native stand-ins in stubs/ (kernel32.c, card.c) and
# sets the environment in which Mono runs DScovery on Linux, starting Xvfb when no display can be
# opened.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
mkdir -p "$stubs/bin"
gcc -shared -fPIC -O2 -o "$stubs/bin/libkernel32.so" "$stubs/kernel32.c"
gcc -shared -fPIC -O2 $(pkg-config --cflags mono-2) -o "$stubs/bin/libmono-profiler-dscard.so" "$stubs/card.c"
export MONO_IOMAP=all
export LD_PRELOAD="$stubs/bin/libkernel32.so"
export LD_LIBRARY_PATH="$stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_ENV_OPTIONS=--profile=dscard
# The Xvfb started last is kept in bin/display; Xvfb writes its number to -displayfd once it takes
# connections.
if [ -z "${DISPLAY:-}" ] || ! xdpyinfo >/dev/null 2>&1; then
    export DISPLAY=$(cat "$stubs/bin/display" 2>/dev/null)
    if ! xdpyinfo >/dev/null 2>&1; then
        read -r n < <(LD_PRELOAD= Xvfb -displayfd 1 -screen 0 1024x768x24 2>"$stubs/bin/xvfb.log" &)
        export DISPLAY=":${n:?Xvfb did not start, see $stubs/bin/xvfb.log}"
        echo "$DISPLAY" > "$stubs/bin/display"
    fi
fi
