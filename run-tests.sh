#!/usr/bin/env bash
# Builds every part and runs all tests under Mono; ends with one line "N passed, N failed".
# The tests' servers run on this machine only: the SQL Server stand-in, an SMTP and an FTP server,
# an X display, and CUPS with a PDF printer (Mono prints and previews only through a CUPS printer).
set -u
cd "$(dirname "$0")"
dotnet build Reporting.slnx -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
work=$(mktemp -d)
export MONO_IOMAP=all SQLSERVER_PORT=14330 SMTP_PORT=2525 SMTP_LOG="$work/smtp.log" FTP_PORT=2121 FTP_ROOT="$work/ftp"
mkdir -p "$FTP_ROOT"
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$SQLSERVER_PORT" "$work/sqlserver" >"$work/sqlserver.log" 2>&1 &
servers=$!
/usr/bin/python3 -u -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" >"$SMTP_LOG" 2>&1 &
servers="$servers $!"
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$FTP_PORT" -d "$FTP_ROOT" -u plant -P plant >"$work/ftp.log" 2>&1 &
servers="$servers $!"
Xvfb -displayfd 3 -screen 0 1280x1024x24 -nolisten tcp -noreset 3>"$work/display" >"$work/xvfb.log" 2>&1 &
servers="$servers $!"
for _ in $(seq 50); do [ -s "$work/display" ] && break; sleep 0.2; done
export DISPLAY=:$(cat "$work/display")
pgrep -x cupsd >/dev/null || cupsd
for _ in $(seq 20); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.5; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null
lpstat -d 2>/dev/null | grep -q PDF || lpadmin -d PDF
trap 'kill $servers 2>/dev/null; rm -rf "$work"' EXIT
sleep 2
log="$work/xunit.log"
# One runner process per test assembly: the native SQLite library does not take a second AppDomain.
# An assembly whose runner ends without its summary counts as one failure.
crashed=0
for tests in */tests/bin/Debug/net48/*.Tests.dll; do
  mono "$runner" "$tests" -noshadow -parallel none 2>&1 | tee -a "$log"
  grep -qE "$(basename "$tests" .dll) +Total:" "$log" || crashed=$((crashed + 1))
done
read -r total failed < <(grep -oE 'Total: +[0-9]+, Errors: +[0-9]+, Failed: +[0-9]+, Skipped: +[0-9]+' "$log" |
  awk -F'[^0-9]+' '{t += $2; f += $3 + $4; s += $5} END {print t - s, f}')
[ -n "${total:-}" ] && [ -n "${failed:-}" ] || { echo "0 passed, 1 failed"; exit 1; }
failed=$((failed + crashed))
echo "$((total - failed + crashed)) passed, $failed failed"
[ "$failed" -eq 0 ]
