#!/usr/bin/env bash
# Starts the sketch pad, zalroRia.exe, under Mono: ./start.sh [picture.jpg]
mkdir -p "$HOME/K-matic/temp" "$HOME/K-matic/Outbox"
MONO_IOMAP=all exec mono "$(dirname "$0")/src/bin/Release/net48/zalroRia.exe" "$@"
