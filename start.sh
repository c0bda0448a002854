#!/usr/bin/env bash
# Starts SydesTarif on this machine's stand-ins: builds the program, the SQL Server stand-in and the
# import service stand-in, starts the SQL Server stand-in on 127.0.0.1,$SQL_PORT, writes the settings
# and the service's registration into Mono's registry under .run/, runs the window under Mono, and
# stops what it started once the window is closed.
set -eu
cd "$(dirname "$0")"
for project in src stubs/SqlServer stubs/ImEx; do dotnet build -v q -nologo "$project" > /dev/null; done
run=$PWD/.run
port=${SQL_PORT:-14330}
export MONO_REGISTRY_PATH=$run/registry MONO_IOMAP=all
mkdir -p "$run/import"
# key <folder under HKLM> name=value...: writes a key as Mono keeps it, one values.xml a folder
key() {
  local dir="$MONO_REGISTRY_PATH/LocalMachine/$1"
  shift
  mkdir -p "$dir"
  { echo '<values>'; for v in "$@"; do echo "<value name=\"${v%%=*}\" type=\"string\">${v#*=}</value>"; done; echo '</values>'; } > "$dir/values.xml"
}
key "software/lorrira/sydes imex" SQLSource=127.0.0.1,$port SQLTrustedCon=False SQLUser=sa SQLPassword=sydes \
  TimeOut_SQL=60 DirImportReferentiel="$run/import"
key "system/currentcontrolset/services/sydes imex" ImagePath="$PWD/stubs/ImEx/bin/Debug/net48/ImEx.exe"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$port" "$run/SYDES.db" &
sql=$!
trap 'kill $sql; pid=$(grep -A1 "\"ProcessId\"" "$MONO_REGISTRY_PATH/LocalMachine/system/currentcontrolset/services/sydes imex/values.xml" | grep -o "[0-9]*<" | tr -d "<"); [ -z "$pid" ] || kill "$pid"' EXIT
mono src/bin/Debug/net48/SydesTarif.exe
