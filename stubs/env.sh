# Sourced (". stubs/env.sh") after the build, before running the add-in, its installer or the tests
# on this machine: what Windows and Excel would give them (README).
export MONO_IOMAP=all                                      # the code's backslash paths
export temp="${temp:-/tmp}"                                # Windows' %temp%
export http_proxy="${http_proxy:-http://127.0.0.1:8642}"   # the registration server stand-in
if [ -z "${DISPLAY:-}" ]; then                             # MsgBox and the forms need a display
  export DISPLAY=:99
  [ -e /tmp/.X11-unix/X99 ] || { Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 2; }
fi
# Commit and Uninstall start RegAsm as Mono's runtime folder followed by "Regasm.exe".
regasm="$(dirname "${BASH_SOURCE[0]}")/RegAsm/bin/Debug/net48/Regasm.exe"
if [ -f "$regasm" ]; then cp "$regasm" /usr/lib/mono/4.5Regasm.exe; fi
