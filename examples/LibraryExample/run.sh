#!/usr/bin/env bash
# Builds the library example, starts the SQL Server stand-in on a loopback port, runs the
# example against it and stops the stand-in.
cd "$(dirname "$0")/../.."
dotnet build examples/LibraryExample/LibraryExample.vbproj -nologo -v q >/dev/null || exit 1
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q >/dev/null || exit 1
port=${1:-14330}
db=$(mktemp -u /tmp/example-XXXXXX.db)
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$port" "$db" > /tmp/sqlserver-stand-in.out &
server=$!
for i in $(seq 50); do grep -q Listening /tmp/sqlserver-stand-in.out && break; sleep 0.1; done
mono examples/LibraryExample/bin/Debug/net48/LibraryExample.exe "Data Source=127.0.0.1,$port;Initial Catalog=Example;User ID=example;Password=example"
rc=$?
kill $server
exit $rc
