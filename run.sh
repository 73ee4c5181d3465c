#!/bin/bash
# bash run.sh test   restores and builds everything, then runs the tests
# bash run.sh start  builds and starts the service (stop it with Ctrl+C)
# Both first start MariaDB, load db/schema.sql and start the SQL Server stand-in on 127.0.0.1:14330.
set -e
cd "$(dirname "$0")"
pgrep -x mariadbd >/dev/null || service mariadb start
mysql < db/schema.sql
dotnet build stubs/SqlServerStandIn/SqlServerStandIn.vbproj
if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
    (cd stubs/SqlServerStandIn/bin/Debug/net48; nohup mono SqlServerStandIn.exe > SqlServerStandIn.log 2>&1 &)
    for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
fi
case "$1" in
    test)
        dotnet build tests/NorviVio.Tests.vbproj
        cd tests/bin/Debug/net48
        mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe" NorviVio.Tests.dll ;;
    start)
        dotnet build src/NorviVio.vbproj
        cd src/bin/Debug/net48
        exec mono NorviVio.exe ;;
    *)
        echo "usage: bash run.sh test|start" >&2; exit 2 ;;
esac
