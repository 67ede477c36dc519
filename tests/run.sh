#!/bin/bash
# Builds the program, the stand-in server and the tests, starts the stand-in on 127.0.0.1 and runs
# the tests against it under Xvfb. Program data goes to a fresh folder, never the user's own.
set -euo pipefail
cd "$(dirname "$0")/.."
for project in src/ShoppingImageAiPro.vbproj stubs/StandIn/StandIn.vbproj tests/ShoppingImageAiPro.Tests/ShoppingImageAiPro.Tests.vbproj; do
    dotnet build "$project" -nologo -v q -clp:ErrorsOnly
done
export XDG_DATA_HOME="$(mktemp -d)"
mkdir -p "$XDG_DATA_HOME/ELTATEC/AIImagePro/tessdata"
cp /usr/share/tesseract-ocr/5/tessdata/*.traineddata "$XDG_DATA_HOME/ELTATEC/AIImagePro/tessdata/"
PORT="${STANDIN_PORT:-18181}"
mono stubs/StandIn/bin/Debug/net48/StandIn.exe "$PORT" "$XDG_DATA_HOME/feedback.jsonl" > "$XDG_DATA_HOME/standin.log" 2>&1 &
STANDIN=$!
trap 'kill $STANDIN 2>/dev/null || true' EXIT
export OPENAI_BASE_URL="http://127.0.0.1:$PORT/v1" ELTATEC_API_URL="http://127.0.0.1:$PORT/api/" FEEDBACK_FILE="$XDG_DATA_HOME/feedback.jsonl"
for _ in $(seq 50); do curl -s -o /dev/null "http://127.0.0.1:$PORT/" && break; sleep 0.2; done
set +e
RUNNER="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
timeout 1200 xvfb-run -a -s "-screen 0 1600x1000x24" mono "$RUNNER" \
    tests/ShoppingImageAiPro.Tests/bin/Debug/net48/ShoppingImageAiPro.Tests.dll -parallel none "$@" | tee "$XDG_DATA_HOME/xunit.log"
status=${PIPESTATUS[0]}
summary=$(grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" "$XDG_DATA_HOME/xunit.log" | tail -1)
if [ -n "$summary" ]; then
    read -r total errors failed skipped < <(echo "$summary" | grep -oE "[0-9]+" | tr '\n' ' ')
    echo "$((total - failed - skipped)) passed, $failed failed, $skipped skipped"
fi
exit "$status"
