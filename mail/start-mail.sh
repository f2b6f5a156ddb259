#!/bin/bash
# Starts this repository's own mail servers on 127.0.0.1, at the ports set in web/web.config, or reuses those
# already running there: an SMTP sink (aiosmtpd) that keeps each message it receives in the Maildir
# .data/mail/sink, and a dovecot instance of its own (POP3 and IMAP, config in .data/mail/dovecot) serving
# the test mailbox MailboxUserID/MailboxPassword from the Maildir .data/mail/<MailboxUserID>.
set -euo pipefail
cd "$(dirname "$0")/.."
setting() { sed -n "s/.*key=\"$1\" value=\"\([^\"]*\)\".*/\1/p" web/web.config; }
MAIL="$PWD/.data/mail"
SMTP_PORT=$(setting SMTPPort) POP3_PORT=$(setting POP3Port) IMAP_PORT=$(setting IMAPPort)
BOX_USER=$(setting MailboxUserID) BOX_PASSWORD=$(setting MailboxPassword)

if [ ! -x /usr/sbin/dovecot ] || [ ! -e /usr/lib/dovecot/imap ] || [ ! -e /usr/lib/dovecot/pop3 ] \
    || ! /usr/bin/python3 -c 'import aiosmtpd' 2>/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y dovecot-pop3d dovecot-imapd python3-aiosmtpd
fi

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
mkdir -p "$MAIL"/sink/{new,cur,tmp} "$MAIL/dovecot" "$MAIL/$BOX_USER"/{new,cur,tmp}
chown -R nobody:nogroup "$MAIL/$BOX_USER"

if ! listening "$SMTP_PORT"; then
    setsid /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$MAIL/sink" \
        </dev/null >"$MAIL/sink.log" 2>&1 &
fi

if ! listening "$POP3_PORT"; then
    echo "$BOX_USER:{PLAIN}$BOX_PASSWORD" >"$MAIL/dovecot/users"
    cat >"$MAIL/dovecot/dovecot.conf" <<CONF
base_dir = $MAIL/dovecot/run
state_dir = $MAIL/dovecot/state
log_path = $MAIL/dovecot/dovecot.log
protocols = pop3 imap
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
mail_location = maildir:$MAIL/%u
pop3_uidl_format = %08Xu%08Xv
passdb {
  driver = passwd-file
  args = $MAIL/dovecot/users
}
userdb {
  driver = static
  args = uid=nobody gid=nogroup home=$MAIL/%u
}
service pop3-login {
  inet_listener pop3 {
    port = $POP3_PORT
  }
  inet_listener pop3s {
    port = 0
  }
}
service imap-login {
  inet_listener imap {
    port = $IMAP_PORT
  }
  inet_listener imaps {
    port = 0
  }
}
CONF
    /usr/sbin/dovecot -c "$MAIL/dovecot/dovecot.conf" </dev/null >/dev/null 2>&1
fi

for _ in $(seq 40); do
    listening "$SMTP_PORT" && listening "$POP3_PORT" && listening "$IMAP_PORT" && break
    sleep 0.25
done
for port in "$SMTP_PORT" "$POP3_PORT" "$IMAP_PORT"; do
    listening "$port" || { tail -5 "$MAIL/sink.log" "$MAIL/dovecot/dovecot.log" >&2; exit 1; }
done
echo "Mail ready on 127.0.0.1: SMTP sink $SMTP_PORT (.data/mail/sink), POP3 $POP3_PORT and IMAP $IMAP_PORT (mailbox $BOX_USER)."
