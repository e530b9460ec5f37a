#!/bin/bash
# Starts ImageInClip under Mono with the stand-ins of stubs/: the 40033 service and TvtComment on
# the sample thread (its pictures go into the program's html folder), stubs/cmd as ComSpec.
set -e
cd "$(dirname "$0")"
dotnet build src/ImageInClip.vbproj -nologo -v q
dotnet build stubs/TVRVLauncher/TVRVLauncher.vbproj -nologo -v q
bin=src/bin/Debug/net48
mkdir -p $bin/html
cp stubs/sample/*.png $bin/html/
if [ ! -f $bin/ImageInClip.ini ]; then
  cp src/ImageInClip_default.ini $bin/ImageInClip.ini
  printf 'BB_thumbnail_ffmpeg_path=%s\nBB_thumbnail_ffprobe_path=%s\n' "$(command -v ffmpeg)" "$(command -v ffprobe)" >> $bin/ImageInClip.ini
fi
if [ -z "$DISPLAY" ]; then
  Xvfb :99 -screen 0 1280x1024x24 & export DISPLAY=:99
  sleep 1
  openbox &
  trayer --edge bottom --align right --widthtype pixel --width 200 --height 32 &
  sleep 1
fi
export MONO_IOMAP=all ComSpec="$PWD/stubs/cmd"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
mono stubs/TVRVLauncher/bin/Debug/net48/TVRVLauncher.exe "$PWD/$bin/anchor_requests.txt" stubs/sample/livejupiter/1700000000.dat &
bash stubs/tvtcomment.sh stubs/sample/livejupiter/1700000000.dat &
cd $bin && mono ImageInClip.exe
