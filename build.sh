#!/bin/sh
# Builds the program into app/, and beside it the stand-in for the engine DLLs (stubs/).
set -e
cd "$(dirname "$0")"
dotnet build src -c Release -o app
gcc -shared -fPIC -O2 -Wall -o 'app/.\VoluMillEngines.dll' stubs/VoluMillEngines.c
ln -sf '.\VoluMillEngines.dll' 'app/.\VoluMillResources.dll'
