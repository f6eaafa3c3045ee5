#!/usr/bin/env bash
# Starts the mail servers of MelleRio and ValreRa on 127.0.0.1, from Debian's packages:
# dovecot-pop3d for POP3 on port 110 (run/dovecot.conf; mailbox user mellerio, password mellerio,
# run/dovecot.users) and python3-aiosmtpd for SMTP on port 25, which delivers every message it is
# given into that mailbox. Port 25 is also where System.Web.Mail sends MelleRio's error notice.
# State (mailbox, logs, pids) in run/.state/mail. Run as root. run/mail.sh stop ends both.
cd "$(dirname "$0")/.."
st="$PWD/run/.state/mail"
if [ -f "$st/smtp.pid" ]; then kill "$(cat "$st/smtp.pid")" 2>/dev/null; rm -f "$st/smtp.pid"; fi
if [ -f "$st/run/master.pid" ]; then kill "$(cat "$st/run/master.pid")" 2>/dev/null; rm -f "$st/run/master.pid"; fi
[ "$1" = stop ] && exit 0
mkdir -p "$st/mellerio/Maildir/cur" "$st/mellerio/Maildir/new" "$st/mellerio/Maildir/tmp"
chown -R mail:mail "$st/mellerio"
sed "s|@STATE@|$st|g; s|@RUN@|$PWD/run|g" run/dovecot.conf > "$st/dovecot.conf"
for port in 110 25; do
    for i in $(seq 20); do ! (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.5; done
done
dovecot -c "$st/dovecot.conf" || { tail -n 5 "$st/dovecot.log"; exit 1; }
# the SMTP server runs as the mailbox's owner, allowed to listen on port 25
nohup setpriv --reuid=mail --regid=mail --clear-groups --inh-caps=+net_bind_service --ambient-caps=+net_bind_service \
    /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$st/mellerio/Maildir" >"$st/smtp.log" 2>&1 &
echo $! > "$st/smtp.pid"
for port in 110 25; do
    for i in $(seq 30); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.5; done
done
echo "mail: POP3 127.0.0.1:110 (mellerio/mellerio), SMTP 127.0.0.1:25"
