#!/usr/bin/env bash
# Starts Galaxy Track with the reader stand-in: builds if needed, starts the reader on 127.0.0.1:5084
# over a working copy of stubs/LLRPReader/tags.txt, runs the program from the working folder (its
# data is then in WORKDIR/App) and stops the reader when the program exits.
#   bash start.sh [WORKDIR]      (WORKDIR defaults to data/)
set -e
cd "$(dirname "$0")"
root=$PWD
app=002_GalaxyTrack/src/bin/Debug/net48/App.exe
reader=stubs/LLRPReader/bin/Debug/net48/LLRPReader.exe
[ -f "$app" ] && [ -f "$reader" ] || dotnet build All.sln -nologo -v q
work=${1:-data}
mkdir -p "$work"
[ -f "$work/tags.txt" ] || cp stubs/LLRPReader/tags.txt "$work/tags.txt"
mono "$reader" "$work/tags.txt" &
reader_pid=$!
trap 'kill $reader_pid' EXIT
cd "$work"
mono "$root/$app"
