#!/usr/bin/env bash
# Starts the controller stand-in (stubs/Controller) and the program on this machine, on the
# display in DISPLAY or else on a new Xvfb display :99. The network search goes to 127.0.0.1,
# never to the broadcast address: the user setting UDPsearchADDRESS is written where Mono reads
# user settings from, the user.config of the program's location.
set -e
cd "$(dirname "$0")"
dotnet build -v q -clp:ErrorsOnly src/myCONTROL.vbproj
dotnet build -v q -clp:ErrorsOnly stubs/Controller/Controller.vbproj
EXE="$PWD/src/bin/Debug/net48/myCONTROL.exe"
CONF=~/.local/share/myCONTROL/myCONTROL.exe_Url_$(printf 'file://%s' "$EXE" | sha1sum | cut -c1-40)
mkdir -p "$CONF"
cat > "$CONF/user.config" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <userSettings>
    <myCONTROL.My.MySettings>
      <setting name="UDPsearchADDRESS" serializeAs="String">
        <value>127.0.0.1</value>
      </setting>
    </myCONTROL.My.MySettings>
  </userSettings>
</configuration>
XML
if [ -z "$DISPLAY" ]; then
    Xvfb :99 -screen 0 1024x768x24 &
    export DISPLAY=:99
fi
# The program starts once the stand-in is up; the stand-in keeps this console, where a typed line
# such as "2 0 120" sets an input.
(sleep 2; MONO_IOMAP=all mono "$EXE") &
exec mono stubs/Controller/bin/Debug/net48/Controller.exe
