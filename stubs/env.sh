# Sourced by run.sh and test.sh: builds the native stand-ins in stubs/ (kernel32.c, card.c) and
# sets the environment in which Mono runs DScovery on Linux, starting Xvfb when there is no display.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
mkdir -p "$stubs/bin"
gcc -shared -fPIC -O2 -o "$stubs/bin/libkernel32.so" "$stubs/kernel32.c"
gcc -shared -fPIC -O2 $(pkg-config --cflags mono-2) -o "$stubs/bin/libmono-profiler-dscard.so" "$stubs/card.c"
export MONO_IOMAP=all
export LD_PRELOAD="$stubs/bin/libkernel32.so"
export LD_LIBRARY_PATH="$stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_ENV_OPTIONS=--profile=dscard
if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:99
    [ -e /tmp/.X11-unix/X99 ] || { Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 & sleep 2; }
fi
