#!/usr/bin/env bash
# Builds and starts Movil as start.sh does (new sample database), then runs the tests against it.
set -euo pipefail
cd "$(dirname "$0")"
./start.sh
estado=0
dotnet test tests/Movil.Tests.vbproj -nologo 2>&1 | tee run/pruebas.log || estado=$?
# The closing line in the plain form: "N passed, N failed".
echo "$(grep -oP 'Passed:\s+\K\d+' run/pruebas.log | tail -1) passed, $(grep -oP 'Failed:\s+\K\d+' run/pruebas.log | tail -1) failed"
exit $estado
