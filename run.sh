#!/usr/bin/env bash
# One entry for both programs (see README.md):
#   ./run.sh test      installs what is missing, builds everything, runs all tests
#   ./run.sh vb        starts the Visual Basic program (Form1)
#   ./run.sh hotstar   starts the C# program (DownloadFromHotstar)
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
work="$root/run"     # the programs' working folder: gecmis.txt, yt-dlp.exe, ffmpeg.exe
vbexe="$root/src/bin/Debug/net48/App.exe"
vbtests="$root/tests/App.Tests/bin/Debug/net48"
csexe="$root/src/Hotstar/bin/Debug/net48/Hotstar.exe"
port=${STANDIN_PORT:-18631}

install() {
  local need=()
  command -v mono >/dev/null || need+=(mono-complete)
  command -v Xvfb >/dev/null || need+=(xvfb)
  command -v ffmpeg >/dev/null || need+=(ffmpeg)
  command -v yt-dlp >/dev/null || need+=(yt-dlp)
  if [ ${#need[@]} -gt 0 ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
  fi
}

# The program names its tools as on Windows and looks for them in its working folder.
tools_in() {
  mkdir -p "$1"
  ln -sf "$(command -v yt-dlp)" "$1/yt-dlp.exe"
  ln -sf "$(command -v ffmpeg)" "$1/ffmpeg.exe"
}

# A local CA that Mono trusts, and the stand-in's certificate for the HTTPS hosts it answers. Each CA
# gets a subject of its own: cert-sync files them by subject, and a second one of the same would clash.
certs() {
  local d="$work/certs"
  [ -f "$d/standin.pem" ] && return
  mkdir -p "$d"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Video downloaders stand-in CA $(date +%s%N)" \
    -addext basicConstraints=critical,CA:TRUE -addext keyUsage=critical,keyCertSign,cRLSign \
    -keyout "$d/ca.key" -out "$d/ca.crt" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=www.youtube.com" -keyout "$d/host.key" -out "$d/host.csr" 2>/dev/null
  printf 'subjectAltName=DNS:www.youtube.com,DNS:youtube.com,DNS:img.youtube.com\nextendedKeyUsage=serverAuth\n' >"$d/ext"
  openssl x509 -req -in "$d/host.csr" -CA "$d/ca.crt" -CAkey "$d/ca.key" -CAcreateserial -days 825 \
    -extfile "$d/ext" -out "$d/host.crt" 2>/dev/null
  cat "$d/host.crt" "$d/host.key" >"$d/standin.pem"
  cert-sync --user "$d/ca.crt" >/dev/null
}

# Starts the stand-in (stubs/standin.py) and points the programs at it.
standins() {
  certs
  python3 "$root/stubs/standin.py" "$root/stubs/catalog.json" "$work/media" "$port" "$work/certs/standin.pem" \
    >"$work/standin.log" 2>&1 &
  local pid=$!
  until grep -q '^ready' "$work/standin.log"; do
    kill -0 $pid 2>/dev/null || { cat "$work/standin.log" >&2; exit 1; }
    sleep 0.5
  done
  export http_proxy=http://127.0.0.1:$port https_proxy=http://127.0.0.1:$port no_proxy=127.0.0.1,localhost
  export PATH="$root/stubs/bin:$PATH"   # explorer.exe and shutdown stand-ins come first
}

display() {
  if [ -z "${DISPLAY:-}" ]; then
    Xvfb :57 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    export DISPLAY=:57
    sleep 1
  fi
}

trap 'kill $(jobs -p) 2>/dev/null' EXIT   # the stand-in and Xvfb end with this script
export MONO_IOMAP=all
case "${1:-}" in
  test)
    install
    dotnet build "$root/tests/App.Tests/App.Tests.vbproj"
    dotnet build "$root/tests/Hotstar.Tests/Hotstar.Tests.csproj"
    tools_in "$vbtests"
    mkdir -p "$work"
    standins
    display
    dotnet test --no-build "$root/tests/App.Tests/App.Tests.vbproj"
    dotnet test --no-build "$root/tests/Hotstar.Tests/Hotstar.Tests.csproj"
    ;;
  vb)
    install
    dotnet build "$root/src/App.vbproj"
    tools_in "$work"
    standins
    display
    cd "$work" && mono "$vbexe"
    ;;
  hotstar)
    install
    dotnet build "$root/src/Hotstar/Hotstar.csproj"
    mkdir -p "$work"
    standins
    display
    cd "$work" && mono "$csexe"
    ;;
  *) echo "usage: $0 test | vb | hotstar" >&2; exit 2 ;;
esac
