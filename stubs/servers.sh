#!/usr/bin/env bash
# Starts the stand-ins for CD's servers and the printers, all on loopback:
#   FTP  (pyftpdlib) ftp://cd:cd@127.0.0.1:2121/  folder $CD_DIR/ftp, sys/system.sqlite built from cd/system.sql
#   SMTP (aiosmtpd)  127.0.0.1:2525               mails kept as a Maildir in $CD_DIR/mail
#   SNMP (snmpd)     one printer per printers/ADDRESS.conf, on ADDRESS:161
# A server already running is left as it is.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
CD_DIR=${CD_DIR:-/tmp/cd}
mkdir -p "$CD_DIR/ftp/cd" "$CD_DIR/ftp/sys" "$CD_DIR/mail/new" "$CD_DIR/mail/cur" "$CD_DIR/mail/tmp"
rm -f "$CD_DIR/ftp/sys/system.sqlite"
sqlite3 "$CD_DIR/ftp/sys/system.sqlite" < "$here/cd/system.sql"
listening() { ss -lnH "$1" "sport = :$2" | grep -q "$3"; }
listening -t 2121 127.0.0.1 || setsid /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -d "$CD_DIR/ftp" -u cd -P cd -w >"$CD_DIR/ftp.log" 2>&1 < /dev/null &
listening -t 2525 127.0.0.1 || setsid /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$CD_DIR/mail" >"$CD_DIR/smtp.log" 2>&1 < /dev/null &
for conf in "$here"/printers/*.conf; do
  ip=$(basename "$conf" .conf)
  listening -u 161 "$ip" || /usr/sbin/snmpd -C -c "$conf" -Lf "$CD_DIR/snmpd-$ip.log" -p "$CD_DIR/snmpd-$ip.pid" "udp:$ip:161"
done
for i in $(seq 50); do listening -t 2121 127.0.0.1 && listening -t 2525 127.0.0.1 && break; sleep 0.2; done
