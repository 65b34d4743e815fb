#!/usr/bin/env bash
# Starts one program from the build output, with the stand-in server (stubs/Server) first:
#   ./start.sh GetFax [/town]        the FAX-number search window
#   ./start.sh KG-DelDupe [/gf|/town] the duplicate-removal window
# Needs an X display (DISPLAY, e.g. from Xvfb). Every fixed address the programs call goes to the
# stand-in server through http_proxy, so no request leaves this machine.
set -e
here=$(cd "$(dirname "$0")" && pwd)
out="$here/out"
port=${STANDIN_PORT:-18080}
if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  mono "$out/StandInServer.exe" "$port" > "${TMPDIR:-/tmp}/standin-server.log" 2>&1 &
  for _ in 1 2 3 4 5 6 7 8 9 10; do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.5; done
fi
# MONO_IOMAP lets the "folder\file" paths of the code open; MONO_PATH lets KG-DelDupe.exe,
# started by GetFax with a "\" in its path, find its libraries.
export http_proxy="http://127.0.0.1:$port" MONO_IOMAP=all MONO_PATH="$out"
prog=$1
shift
exec mono "$out/$prog.exe" "$@"
