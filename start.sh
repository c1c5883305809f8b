#!/usr/bin/env bash
# Builds the program and starts it under Xvfb from run/, a folder that stands for drive C.
# The update server (stubs/update-server) and the daytime server answer on 127.0.0.1; the
# settings point the program at them, and at nothing for the primary (licence) server.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -c Release -v q
dotnet build stubs/ObnoRio/ObnoRio.vbproj -c Release -v q
mkdir -p run
cp src/bin/Release/net48/App.exe 'run/C:\Program Files\ObnoRio\App.exe'
cp stubs/ObnoRio/bin/Release/net48/ObnoRio.exe 'run/C:\Program Files\ObnoRio\ObnoRio.exe'
csharp -r:Microsoft.VisualBasic -e '
foreach (var s in new[] { "Version=3.10.260601", "PingServer=127.0.0.1", "TimeServer=127.0.0.1",
    "SecondaryServer=http://127.0.0.1:8088/", "PrimaryServer=http://127.0.0.1:8089/" })
    Microsoft.VisualBasic.Interaction.SaveSetting("ObnoRio", "Config", s.Split((char)61)[0], s.Split((char)61)[1]);'
python3 -m http.server 8088 --bind 127.0.0.1 --directory stubs/update-server >/dev/null 2>&1 &
servers=$!
socat TCP-LISTEN:13,bind=127.0.0.1,reuseaddr,fork SYSTEM:date &
servers="$servers $!"
trap 'kill $servers' EXIT
cd run
xvfb-run -a mono 'C:\Program Files\ObnoRio\App.exe'
