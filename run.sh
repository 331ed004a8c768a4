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

display() {
  if [ -z "${DISPLAY:-}" ]; then
    Xvfb :57 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    export DISPLAY=:57
    sleep 1
  fi
}

export MONO_IOMAP=all
case "${1:-}" in
  test)
    install
    dotnet build "$root/tests/App.Tests/App.Tests.vbproj"
    dotnet build "$root/tests/Hotstar.Tests/Hotstar.Tests.csproj"
    tools_in "$vbtests"
    display
    dotnet test --no-build "$root/tests/App.Tests/App.Tests.vbproj"
    dotnet test --no-build "$root/tests/Hotstar.Tests/Hotstar.Tests.csproj"
    ;;
  vb)
    install
    dotnet build "$root/src/App.vbproj"
    tools_in "$work"
    display
    cd "$work" && exec mono "$vbexe"
    ;;
  hotstar)
    install
    dotnet build "$root/src/Hotstar/Hotstar.csproj"
    display
    mkdir -p "$work" && cd "$work" && exec mono "$csexe"
    ;;
  *) echo "usage: $0 test | vb | hotstar" >&2; exit 2 ;;
esac
