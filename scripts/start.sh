#!/bin/bash
# Builds the program and starts it: PostgreSQL and the stand-ins, then the web host.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
dotnet build "$ROOT/Symera.slnx" -v q --nologo
bash "$ROOT/scripts/services.sh"
bash "$ROOT/scripts/web.sh"
echo "The link directory runs at http://127.0.0.1:8080/Default.aspx (sign in as admin, password admin)"
