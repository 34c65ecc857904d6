#!/usr/bin/env bash
# Starts ConsultaSunat on this machine's stand-ins: scripts/services.sh, then the built program (or
# the command given) with the browser-engine stand-in, on $DISPLAY (under xvfb-run where there is none).
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
bash "$root/scripts/services.sh"
export MONO_IOMAP=all LANG=es_PE.UTF-8 MONO_BROWSER_ENGINE=webkit
export MONO_PATH=$root/stubs/MonoWebKit/bin/Debug/net48 http_proxy=http://127.0.0.1:${SUNAT_PORT:-8091}
[ $# -gt 0 ] || set -- mono "$root/src/bin/Debug/net48/ConsultaSunat.exe"
if [ -n "${DISPLAY:-}" ]; then exec "$@"; else exec xvfb-run -a -s "-screen 0 1024x768x24" "$@"; fi
