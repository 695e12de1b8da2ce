#!/usr/bin/env bash
# Runs PF3-Updater.exe, with any arguments, from its PF3 folder (the build output) with the
# stand-ins of stubs/: the update server on the sample folder, reached through http_proxy,
# and cmd first on PATH. It needs a display: prefix xvfb-run -a where there is none.
stubs=$(cd "$(dirname "$0")/../stubs" && pwd)
cd "$(dirname "$0")/src/bin/Debug/net48" || exit 1
python3 "$stubs/update_server.py" "$stubs/updates" 8765 </dev/null >/dev/null 2>&1 &
server=$!
trap 'kill $server' EXIT
sleep 1
# Reading the output through a pipe waits for the copy that the updater restarts as, too
PATH="$stubs:$PATH" http_proxy=http://127.0.0.1:8765 MONO_IOMAP=all mono PF3-Updater.exe "$@" | cat
