#!/usr/bin/env bash
# Starts the web site under xsp4 on 127.0.0.1 (port $1, default 8080) after the build has filled its bin/.
cd "$(dirname "$0")/002_WebMail/src/WebMail" || exit 1
exec xsp4 --address 127.0.0.1 --port "${1:-8080}" --root . --nonstop
