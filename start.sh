#!/bin/bash
# Starts the program as a user would, after the build (test.sh): first the SQL Server stand-in, when
# nothing listens on 127.0.0.1:1433 yet, on the data folder it keeps; then the program under Mono
# with the registry stand-in, on the current X display or, without one, under xvfb-run.
# Settings: T3_HOME (kept state, ~/.t3autoback), T3_SA_PASSWORD (the stand-in's sa password).
here=$(cd "$(dirname "$0")" && pwd)
state=${T3_HOME:-$HOME/.t3autoback}
mkdir -p "$state"
[ -d "$state/registry" ] || cp -r "$here/stubs/registry" "$state/registry"
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  nohup dotnet "$here/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$state/data" "${T3_SA_PASSWORD:-T3backup}" >"$state/sqlserver.log" 2>&1 &
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
export MONO_IOMAP=all MONO_REGISTRY_PATH="$state/registry" PATH="$here/stubs:$PATH"
exe="$here/src/bin/Debug/net48/WindowsApplication1.exe"
if [ -n "$DISPLAY" ]; then exec mono "$exe"; else exec xvfb-run -a mono "$exe"; fi
