#!/usr/bin/env bash
# Builds everything and runs all tests under Mono (installs what is missing); prints "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
export PATH="$PATH:/usr/sbin:/sbin"
need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
/usr/bin/python3 -c "import pyftpdlib" 2>/dev/null || need="$need python3-pyftpdlib"
command -v cupsd >/dev/null || need="$need cups printer-driver-cups-pdf"
command -v pdftotext >/dev/null || need="$need poppler-utils"
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null || exit 1
fi
# The default printer is a cups-pdf queue: each job lands as a PDF in ~/PDF.
lpstat -r 2>/dev/null | grep -q 'is running' || { mkdir -p /run/cups; cupsd; sleep 2; }
lpstat -d 2>/dev/null | grep -q ': PDF$' || { lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null && lpadmin -d PDF; }
dotnet build tests/GaltaRel.Tests.vbproj -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
export MONO_IOMAP=all
out=$(mktemp -d)
xvfb-run -a mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/bin/Debug/net48/GaltaRel.Tests.dll -noshadow -xml "$out/r.xml" "$@"
rc=$?
python3 - "$out/r.xml" "$rc" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find('assembly')
    p, f = int(a.get('passed')), int(a.get('failed')) + int(a.get('errors', 0))
except Exception:
    p, f = 0, 1
print(f"{p} passed, {f} failed")
sys.exit(0 if p > 0 and f == 0 and sys.argv[2] == '0' else 1)
PY
