#!/bin/bash
# Builds every part into the install folder out/solvefen6.
set -e
cd "$(dirname "$0")"
OUT=out/solvefen6
mkdir -p "$OUT"
for proj in 001_RunSolveFen/src/RunSolveFen.vbproj 002_SetupWizard/src/SetupWizard.vbproj; do
    dotnet build "$proj" -c Release -nologo -v q -o "$OUT"
done
rm -f "$OUT"/*.pdb
