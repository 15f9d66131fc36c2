#!/bin/bash
# Builds and starts the app (PostgreSQL, fastcgi-mono-server4, nginx) and prints its URL.
# The services keep running; `./start.sh stop` stops them.
cd "$(dirname "$0")" || exit 1
if [ "$1" = stop ]; then exec scripts/services.sh stop; fi
scripts/services.sh start "$1" >&2 || exit 1
echo "http://127.0.0.1:8080/kb/iKB/KBHome.aspx"
