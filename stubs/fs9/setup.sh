#!/usr/bin/env bash
# Stand-in for the flight simulator FS9: lays out a folder with the files the installer looks for
# (an empty FS9.exe, scenery.cfg, Addon Scenery, Scenery\World\scenery, Effects, Aircraft) and
# writes the registry value the installer reads, Software\Microsoft\Microsoft Games\
# Flight Simulator\9.0 "EXE Path", where Mono's Microsoft.Win32.Registry keeps the user's keys.
# Usage: bash stubs/fs9/setup.sh FOLDER
set -e
fs=$(mkdir -p "$1" && cd "$1" && pwd)
mkdir -p "$fs/Addon Scenery" "$fs/Scenery/World/scenery" "$fs/Effects" "$fs/Aircraft"
: > "$fs/FS9.exe"
cp "$(dirname "$0")/scenery.cfg" "$fs/scenery.cfg"
key="$HOME/.mono/registry/CurrentUser/software/microsoft/microsoft games/flight simulator/9.0"
mkdir -p "$key"
printf '<values>\n<value name="EXE Path"\ntype="string">%s</value>\n</values>\n' "$fs" > "$key/values.xml"
