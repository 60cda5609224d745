#!/usr/bin/env bash
# Starts the stand-ins, each once: the printers (Debian's snmpd on 127.0.0.2-4, port 161), and
# the central office's FTP server (pyftpdlib, 127.0.0.1:2121) and mail server (aiosmtpd,
# 127.0.0.1:2525, which prints each message to mail.log). Their files live in $central.
set -e
here=$(cd "$(dirname "$0")" && pwd)
central=${EVNEVEX_CENTRAL:-/var/lib/evnevex/central}
mkdir -p "$central/lecturas" "$central/sistema" "$central/snmp"
for p in printerA:127.0.0.2 printerB:127.0.0.3 plain:127.0.0.4; do
  pgrep -f "udp:${p#*:}:161" >/dev/null || SNMP_PERSISTENT_DIR="$central/snmp" snmpd -C -c "$here/${p%%:*}.conf" \
    -M /nonexistent -Lf "$central/${p%%:*}.log" "udp:${p#*:}:161"
done
[ -f "$central/sistema/System.db" ] || sqlite3 "$central/sistema/System.db" < "$here/central.sql"
pgrep -f "pyftpdlib -i 127.0.0.1 -p 2121" >/dev/null || setsid /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w \
  -d "$central" -u evnevex -P evnevex > "$central/ftp.log" 2>&1 &
pgrep -f "aiosmtpd -n -l 127.0.0.1:2525" >/dev/null || setsid /usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:2525 \
  > "$central/mail.log" 2>&1 &
for port in 2121 2525; do
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
