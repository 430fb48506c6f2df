#!/usr/bin/env bash
# Starts Test B360 under Mono against the beacon stand-in (needs root for the port link in /dev and a
# display). Builds if needed, starts the program through the Mono launcher in the background and the
# beacon stand-in in the foreground: type the beacon's lines there; Ctrl+D ends both.
# Use: ./start.sh [serial number] [week] [year]      PUERTO=/dev/ttyUSB_COMn picks another link.
set -e
cd "$(dirname "$0")"
PUERTO=${PUERTO:-/dev/ttyUSB_COM9}
dotnet build stubs/MonoSerie/MonoSerie.vbproj -nologo -v q > /dev/null
dotnet build stubs/Baliza/Baliza.vbproj -nologo -v q > /dev/null
cd stubs/MonoSerie/bin/Debug/net48
CONFIGURACION=$(mono MonoSerie.exe --configuracion)
(sleep 2; MONO_CONFIG=$CONFIGURACION MONO_IOMAP=all exec mono MonoSerie.exe) &
PROGRAMA=$!
trap 'kill $PROGRAMA 2> /dev/null || true' EXIT
echo "En Test B360 elija el puerto $PUERTO en 'Puerto PC' y pulse CONECTAR."
mono ../../../../Baliza/bin/Debug/net48/Baliza.exe "$PUERTO" "$@"
