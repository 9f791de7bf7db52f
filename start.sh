#!/usr/bin/env bash
# Builds and starts the program with its stand-ins: the feedback server stand-in on
# 127.0.0.1:${FEEDBACK_PORT:-8765} behind FONTPREVIEWERPP_FEEDBACK_URL, the Explorer stand-in on
# PATH, and Xvfb when there is no display.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src -c Release -nologo -v q
dotnet build stubs/FeedbackServer -c Release -nologo -v q
port=${FEEDBACK_PORT:-8765}
mono stubs/FeedbackServer/bin/Release/net48/FeedbackServer.exe "$port" "$PWD/feedback-store.jsonl" &
server=$!
trap 'kill $server' EXIT
export FONTPREVIEWERPP_FEEDBACK_URL="http://127.0.0.1:$port/"
export PATH="$PWD/stubs/explorer:$PATH"
app=(mono src/bin/Release/net48/FontPreviewerPP.exe)
if [ -z "${DISPLAY:-}" ]; then app=(xvfb-run -a -s "-screen 0 1600x1000x24" "${app[@]}"); fi
"${app[@]}"
