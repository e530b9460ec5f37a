#!/bin/bash
# Stand-in for TvtComment, the comment viewer ImageInClip works with. While it runs it keeps a
# process named tvtcomment alive (a copy of sleep under that name: Mono matches the executable's
# file name), and it sends each post of a 2ch dat file to ImageInClip, as TvtComment does.
#   tvtcomment.sh <board>/<thread>.dat [port]   (the dat file's folder name is the board)
dat="$1"
port="${2:-40034}"
thread=$(basename "$dat" .dat)
board=$(basename "$(dirname "$dat")")
dir=$(mktemp -d)
cp "$(command -v sleep)" "$dir/tvtcomment"
"$dir/tvtcomment" infinity &
alive=$!
trap 'kill $alive 2>/dev/null; rm -rf "$dir"; exit 0' INT TERM EXIT
until curl -s -o /dev/null "http://127.0.0.1:${port}/"; do sleep 0.5; done
title=$(head -n 1 "$dat" | awk -F '<>' '{print $5}')
res=0
while IFS= read -r line; do
  res=$((res + 1))
  id=$(printf '%s' "$line" | awk -F '<>' '{print $3}' | sed -n 's/.*ID:\([^ ]*\).*/\1/p')
  body=$(printf '%s' "$line" | awk -F '<>' '{print $4}' | sed 's/ *<br> */\n/g; s/&gt;/>/g; s/&lt;/</g; s/&amp;/\&/g')
  post="[TvtComment_$(date +%s)_${res}_${id}_http://127.0.0.1/test/read.cgi/${board}/${thread}/]${title}"$'\v'"${body}"
  curl -s -G -o /dev/null --data-urlencode "temp=${post}" "http://127.0.0.1:${port}/WI_ImageURL.html"
  sleep 1
done < "$dat"
wait $alive
