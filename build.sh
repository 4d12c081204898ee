#!/bin/bash
# Builds every part into the install folder out/solvefen6.
set -e
cd "$(dirname "$0")"
OUT=out/solvefen6
mkdir -p "$OUT"
for proj in 001_RunSolveFen/src/RunSolveFen.vbproj 002_SetupWizard/src/SetupWizard.vbproj; do
    dotnet build "$proj" -c Release -nologo -v q -o "$OUT"
done
# The web app, with the stand-ins and packages it loads.
dotnet build 003_SolveFen/src/SolveFen.vbproj -c Release -nologo -v q -o "$OUT/bin"
rm -f "$OUT"/*.pdb "$OUT"/bin/*.pdb
# The engine's resources and the template projects; their databases are built from SQL text.
cp -r 003_SolveFen/src/_engine 003_SolveFen/src/template_* "$OUT"/
cp stubs/ftiens4/*.js "$OUT"/_engine/config/static/   # the tree script's stand-in
cp stubs/CalendarPopup/CalendarPopup.js "$OUT"/_engine/   # the dataset forms' date picker stand-in
mkdir -p "$OUT"/_engine/reports   # the report list reads it, also when it holds no report
cp 003_SolveFen/src/web.config 003_SolveFen/src/default.htm "$OUT"/
cp 003_SolveFen/src/*.aspx "$OUT"/_engine/
mv "$OUT"/_engine/broken_links.aspx "$OUT"/_engine/reports/   # linked as a report
for sql in "$OUT"/_engine/config/*.sql "$OUT"/template_*/data/*.sql; do
    rm -f "${sql%.sql}.sdf"
    sqlite3 "${sql%.sql}.sdf" < "$sql" > /dev/null
    rm "$sql"
done
