#!/usr/bin/env bash
# Stand-in for 1C:Enterprise 8, which can't be had here. It is not the platform: it only lays out
# in a folder what the platform leaves in a Windows profile, and can run a process named 1cv8.
#   bash stubs/1cv8.sh DIR       makes DIR anew and prints the export lines that point
#                                APPDATA, LOCALAPPDATA, TEMP and USERPROFILE at it
#   bash stubs/1cv8.sh run DIR   starts a waiting process named 1cv8 (a running client) and
#                                prints its pid
set -e
if [ "$1" = run ]; then
  mkdir -p "$2" && cp /bin/sleep "$2/1cv8"
  "$2/1cv8" infinity > /dev/null 2>&1 &
  echo $!
  exit
fi
dir=$(realpath -m "$1")
rm -rf "$dir"
roaming=$dir/Roaming/1C local=$dir/Local/1C
mkdir -p "$roaming/1CEStart" "$roaming/1cv8" "$local/1cv8" "$dir/Temp" "$dir/bases"
touch "$roaming/1cv8/1cv8strt.pfl"
win() { printf '%s' "$1" | tr / '\\'; }

# entry NAME ID CONNECT [FILE...]: one 11-line ibases.v8i entry, its base folder holding FILEs
# and its cache folders in both roots
n=0
entry() {
  local name=$1 id=$2 connect=$3
  shift 3
  n=$((n + 1))
  printf '[%s]\r\nConnect=%s\r\nID=%s\r\nOrderInList=%d\r\nFolder=/\r\nOrderInTree=%d\r\nExternal=0\r\nClientConnectionSpeed=Normal\r\nApp=Auto\r\nWA=1\r\nVersion=8.3\r\n' \
    "$name" "$connect" "$id" "$n" "$n" >> "$roaming/1CEStart/ibases.v8i"
  for f in "$@"; do touch "$base/$f"; done
  mkdir -p "$roaming/1cv8/$id/sub" "$local/1cv8/$id/sub"
  echo cache > "$roaming/1cv8/$id/sub/readonly.bin" && chmod a-w "$roaming/1cv8/$id/sub/readonly.bin"
  echo cache > "$roaming/1cv8/$id/1cv8.pfl"
  echo cache > "$local/1cv8/$id/sub/config.bin"
}
filebase() { base=$dir/bases/$1 && mkdir -p "$base" && entry "$1" "$2" "File=\"$(win "$base")\";" 1Cv8.1CD "${@:3}"; }
printf '\xef\xbb\xbf' > "$roaming/1CEStart/ibases.v8i"
filebase Бухгалтерия 0a1b2c3d-0000-4000-8000-000000000001
filebase Locked 0a1b2c3d-0000-4000-8000-000000000002 1Cv8.1CL 1Cv8tmp.1CL
filebase Backup 0a1b2c3d-0000-4000-8000-000000000003 1Cv8.cdn
base=$dir/lan && mkdir -p "$base"
entry Share 0a1b2c3d-0000-4000-8000-000000000004 "File=\"\\$(win "$base")\";" 1Cv8.1CD
base=$dir/lanlock && mkdir -p "$base"
entry ShareLocked 0a1b2c3d-0000-4000-8000-000000000005 "File=\"\\$(win "$base")\";" 1Cv8.1CD 1Cv8.1CL
entry Server 0a1b2c3d-0000-4000-8000-000000000006 'Srvr="srv1c";Ref="trade";'
entry Missing 0a1b2c3d-0000-4000-8000-000000000007 "File=\"$(win "$dir/bases/Missing")\";"
rm -r "$roaming/1cv8/0a1b2c3d-0000-4000-8000-000000000006"

mkdir -p "$dir/Temp/v8_1A2B/sub" "$dir/Temp/1Cv8Backup_1" "$dir/Temp/1Cv8Update_1" "$dir/Temp/other"
echo tmp > "$dir/Temp/v8_1A2B/sub/a.tmp"
echo "export APPDATA=$dir/Roaming LOCALAPPDATA=$dir/Local TEMP=$dir/Temp USERPROFILE=$dir"
