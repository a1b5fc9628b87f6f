#!/usr/bin/env bash
# gui.sh build | test | start
#   build: GUI, and the CABARC and scanning-utility stand-ins into $CAPTURE/tools
#   test:  build, then run the xunit tests under Mono on an Xvfb display
#   start: build, make the databases from src/schema if missing, start the SMTP sink, run GUI
set -euo pipefail
cd "$(dirname "$0")"
CAPTURE=/tmp/capture
export MONO_IOMAP=all
build() {
    dotnet build src/GUI.vbproj -nologo -v q
    dotnet build stubs/CABARC/CABARC.vbproj -nologo -v q -o $CAPTURE/tools
    dotnet build stubs/pro/pro.vbproj -nologo -v q -o $CAPTURE/tools
}
display() {
    if [ -z "${DISPLAY:-}" ]; then
        export DISPLAY=:99
        Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
        sleep 2
    fi
}
smtp() {
    python3 -c 'import socket; socket.create_connection(("127.0.0.1", 25)).close()' 2>/dev/null ||
        { python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:25 >>$CAPTURE/mail.log 2>&1 & sleep 1; }
}
case "${1:-}" in
    build) build ;;
    test)
        build
        dotnet build tests/GUI.Tests.vbproj -nologo -v q
        # the runner beside the tests, so that the program's start folder holds its schema
        cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* tests/bin/Debug/net48/
        mkdir -p $CAPTURE
        smtp
        display
        mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/GUI.Tests.dll -parallel none
        ;;
    start)
        build
        mkdir -p $CAPTURE/images $CAPTURE/storage $CAPTURE/errors $CAPTURE/working
        [ -f $CAPTURE/archive.mdb ] || sqlite3 $CAPTURE/archive.mdb < src/schema/archive.sql
        [ -f $CAPTURE/metadata.mdb ] || sqlite3 $CAPTURE/metadata.mdb < src/schema/metadata.sql
        smtp
        display
        mono src/bin/Debug/net48/GUI.exe
        ;;
    *) echo "usage: $0 build|test|start" >&2; exit 2 ;;
esac
