#!/bin/bash
# Starts the program the way its users start it, on this machine: builds it, copies Debian's OCR
# data into the program's tessdata folder, starts the stand-in server (stubs/StandIn) in the
# background and points the program at it. Runs under the current DISPLAY, or Xvfb without one.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/ShoppingImageAiPro.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build stubs/StandIn/StandIn.vbproj -nologo -v q -clp:ErrorsOnly
TESSDATA="${XDG_DATA_HOME:-$HOME/.local/share}/ELTATEC/AIImagePro/tessdata"
mkdir -p "$TESSDATA"
cp -n /usr/share/tesseract-ocr/5/tessdata/*.traineddata "$TESSDATA/"
PORT="${STANDIN_PORT:-18080}"
mono stubs/StandIn/bin/Debug/net48/StandIn.exe "$PORT" > "${TMPDIR:-/tmp}/standin-$PORT.log" 2>&1 &
STANDIN=$!
trap 'kill $STANDIN 2>/dev/null || true' EXIT
export OPENAI_BASE_URL="http://127.0.0.1:$PORT/v1" ELTATEC_API_URL="http://127.0.0.1:$PORT/api/"
if [ -n "${DISPLAY:-}" ]; then
    mono src/bin/Debug/net48/ShoppingImageAiPro.exe
else
    xvfb-run -a -s "-screen 0 1600x1000x24" mono src/bin/Debug/net48/ShoppingImageAiPro.exe
fi
