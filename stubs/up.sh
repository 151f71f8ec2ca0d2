#!/bin/bash
# Sets up and starts the stand-ins that DayEndMail runs on here (sourced by start.sh and
# tests/run.sh): Mono, Xvfb and a window manager from Debian, smtp.gmail.com and www.google.com pointed at
# 127.0.0.1, a certificate for the SMTP stand-in that Mono trusts, the stand-in servers
# (SQL Server on 1433, SMTP on 25 and 587, the internet check's page on 80), a plain process
# named Outlook, and the Office stand-ins built beside the program in out/app.
set -e
top=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
out=$top/out
export MAILBOX=${MAILBOX:-$out/mailbox}
mkdir -p "$out" "$MAILBOX"
if ! command -v openbox >/dev/null || ! command -v sqlite3 >/dev/null || ! command -v xdotool >/dev/null || [ ! -f /usr/lib/mono/4.5/Facades/netstandard.dll ] || [ ! -f /usr/lib/mono/4.5/System.Web.dll ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends mono-devel mono-runtime \
    libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil libmono-system-web4.0-cil \
    ca-certificates-mono xvfb xauth xdotool openbox openssl sqlite3 >/dev/null
fi
grep -q "smtp.gmail.com" /etc/hosts || echo "127.0.0.1 smtp.gmail.com www.google.com" >> /etc/hosts
if [ ! -f "$out/smtp.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=smtp.gmail.com/O=DayEndMail stand-in $(date +%s)" -keyout "$out/smtp.key" -out "$out/smtp.crt" \
    -addext "subjectAltName=DNS:smtp.gmail.com,DNS:localhost,DNS:127.0.0.1,IP:127.0.0.1" -addext "basicConstraints=critical,CA:TRUE" 2>/dev/null
  cat /etc/ssl/certs/ca-certificates.crt "$out/smtp.crt" > "$out/trust.crt"
  cert-sync --quiet "$out/trust.crt"
fi
dotnet build -v q -nologo "$top/src/DayEndMail.vbproj" -o "$out/app" >/dev/null
dotnet build -v q -nologo "$top/stubs/Office/Office.vbproj" -o "$out/app" >/dev/null
if ! (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet build -v q -nologo "$top/stubs/Servers/Servers.vbproj" -o "$out/servers" >/dev/null
  OPENSSL_CONF="$top/stubs/Servers/openssl.cnf" nohup dotnet "$out/servers/Servers.dll" "$MAILBOX" "$out/smtp.crt" "$out/smtp.key" "$out/DayEnd.db" "$top/src/Schema.sql" > "$out/servers.log" 2>&1 &
  for i in $(seq 50); do grep -q ready "$out/servers.log" && break; sleep 0.2; done
fi
if ! pgrep -x Outlook >/dev/null; then
  cp /bin/sleep "$out/Outlook"
  nohup "$out/Outlook" infinity >/dev/null 2>&1 &
fi
export MONO_IOMAP=all
# The program runs in its users' culture, en-IN (dates read and written day first); Mono carries its data.
export LANG=en_IN.UTF-8
# Runs a Mono program under Xvfb with a window manager, so that a form can be minimised.
on_display() {
  xvfb-run -a sh -c 'openbox >/dev/null 2>&1 & sleep 1; exec mono "$@"' mono "$@"
}
