#!/usr/bin/env bash
# Starts one program the way its user does: bash start.sh KillMipmaps|CheckForUpdate|ZalvoTor
# It builds, lays out run/<program> (the installer's run folder is the sample add-on archive with
# the three programs in it), starts the update server stand-in, writes the FS9 stand-in and its
# registry value, and runs the program with Mono from that folder.
set -e
prog=$1
root=$(cd "$(dirname "$0")" && pwd)
port=${UPDATE_SERVER_PORT:-8321}
run=$root/run/$prog
bin() { echo "$root/$1/src/bin/Debug/net48"; }
case $prog in KillMipmaps|CheckForUpdate|ZalvoTor) ;; *) echo "usage: bash start.sh KillMipmaps|CheckForUpdate|ZalvoTor" >&2; exit 2 ;; esac
dotnet build "$root/ZalvoTor.slnx" -nologo -v q
rm -rf "$run" && mkdir -p "$run"
case $prog in
  KillMipmaps)
    cp "$(bin KillMipmaps)/KillMipmaps.exe" "$run/"
    cp -r "$root/stubs/archive/FS9/CYYJ" "$run/" ;;
  CheckForUpdate)
    cp "$(bin CheckForUpdate)/CheckForUpdate.exe" "$(bin CheckForUpdate)/DotNetZip.dll" "$root/stubs/archive/Config.dat" "$run/" ;;
  ZalvoTor)
    cp -r "$root/stubs/archive/." "$run/"
    cp "$(bin KillMipmaps)/KillMipmaps.exe" "$(bin CheckForUpdate)/CheckForUpdate.exe" "$(bin ZalvoTor)/ZalvoTor.exe" "$(bin ZalvoTor)/DotNetZip.dll" "$run/"
    bash "$root/stubs/fs9/setup.sh" "$root/run/FS9" ;;
esac
if [ -f "$run/Config.dat" ]; then
  sed -i "s#^SERVER=.*#SERVER=http://127.0.0.1:$port\r#" "$run/Config.dat"
  UPDATE_SERVER_PORT=$port bash "$root/stubs/update_server/serve.sh" >/dev/null 2>&1 &
  trap 'kill $! 2>/dev/null' EXIT
  sleep 1
fi
cd "$run"
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then mono "$prog.exe"; else xvfb-run -a mono "$prog.exe"; fi
