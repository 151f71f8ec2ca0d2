#!/bin/bash
# Builds DayEndMail, its stand-ins and tests, starts the stand-ins and runs the tests under Xvfb.
. "$(dirname "$0")/../stubs/up.sh"
dotnet build -v q -nologo "$top/tests/DayEndMail.Tests.vbproj" -o "$out/app" > "$out/build.log" || { cat "$out/build.log"; exit 1; }
cd "$out/app"
set +e
rm -f "$out/results.xml"
on_display xunit.console.exe DayEndMail.Tests.dll -noshadow -noappdomain -xml "$out/results.xml" "$@"
python3 - "$out/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find("assembly")
failed = int(a.get('failed')) + int(a.get('errors'))
print(f"{a.get('passed')} passed, {failed} failed")
sys.exit(1 if failed or a.get('passed') == '0' else 0)
PY
