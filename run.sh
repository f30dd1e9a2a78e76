#!/usr/bin/env bash
# Builds the site (src/), the SQL Server stand-in (stubs/SqlServerStandIn) and the tests, then
#   ./run.sh test   starts the stand-in on a new database and the site, runs all the tests and stops them;
#   ./run.sh start  starts the stand-in, fastcgi-mono-server4 and nginx and keeps them up until Ctrl+C.
set -eu
cd "$(dirname "$0")"
dotnet build stubs/SqlServerStandIn/SqlServerStandIn.vbproj -nologo -v q
dotnet build tests/AppCtrlCustom.Tests/AppCtrlCustom.Tests.vbproj -nologo -v q

work=$(mktemp -d)
ln -s "$PWD/src" "$work/site"
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$work"' EXIT
mono stubs/SqlServerStandIn/bin/SqlServerStandIn.exe 14330 "$work/db.sqlite" src/App_Data/ActPayAttPaidFrom.sql &
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
nginx -p "$work" -c "$PWD/deploy/nginx.conf" -g 'daemon off;' &
for port in 14330 9000 8080; do
    timeout 60 bash -c "until (: </dev/tcp/127.0.0.1/$port) 2>/dev/null; do sleep 0.5; done"
done

case "${1:-test}" in
    start)
        echo "Open http://127.0.0.1:8080/FrmPayMethod.aspx?acmYear=113&acmNo=1001&acmNo1=1&acpPayYear=113&acpPayNo=5&acpPayNo1=0&datastage=P"
        wait ;;
    *)
        mono tests/AppCtrlCustom.Tests/bin/runner/xunit.console.exe tests/AppCtrlCustom.Tests/bin/AppCtrlCustom.Tests.dll ;;
esac
