#!/usr/bin/env bash
# Starts the auditService in the foreground (Ctrl+C ends it): starts PostgreSQL if it is not
# running, makes the database "auditservice" from db/schema.sql if it is missing, builds the
# service if it is not built yet and runs it under Mono with SystemConfig.xml beside the program.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
if ! pg_isready -h 127.0.0.1 -q; then
  service postgresql start
  until pg_isready -h 127.0.0.1 -q; do sleep 1; done
fi
"$here/db/create-db.sh" auditservice
exe="$here/bin/Debug/net48/auditService.exe"
[ -f "$exe" ] || dotnet build "$here/auditService.vbproj"
cd "$(dirname "$exe")"
MONO_IOMAP=all exec mono auditService.exe "$@"
