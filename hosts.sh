#!/usr/bin/env bash
# Installs (Debian packages), configures and starts the hosts that Mail2SMS, the example and the tests use,
# all on 127.0.0.1: postfix (SMTP, port 25, AUTH through dovecot), dovecot (POP3, port 110) and the
# SMS web service stand-in (stubs/sms_gateway.py, port 8089). Safe to run again.
set -e
cd "$(dirname "$0")"
if ! command -v mono-service >/dev/null || ! command -v postfix >/dev/null || ! command -v dovecot >/dev/null; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete mono-4.0-service postfix dovecot-pop3d
fi
# mail2sms: the mailbox the service polls (every unknown local recipient lands there); alice, bob: senders and recipients
for user in mail2sms alice bob; do id "$user" >/dev/null 2>&1 || useradd -m "$user"; done
postconf -e inet_interfaces=loopback-only inet_protocols=ipv4 myhostname=localhost 'mydestination=localhost, sms.example' \
  local_recipient_maps= luser_relay=mail2sms smtpd_sasl_type=dovecot smtpd_sasl_path=private/auth smtpd_sasl_auth_enable=yes
cat > /etc/dovecot/local.conf <<'CONF'
protocols = pop3
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
auth_username_format = %n
mail_location = mbox:~/mail:INBOX=/var/mail/%u
mail_privileged_group = mail
# every mailbox user's password is "secret" (App.config)
passdb {
  driver = static
  args = password=secret
}
userdb {
  driver = passwd
}
service auth {
  unix_listener /var/spool/postfix/private/auth {
    mode = 0660
    user = postfix
    group = postfix
  }
}
CONF
newaliases
if postfix status 2>/dev/null; then postfix stop; fi
postfix start
if doveadm service status >/dev/null 2>&1; then doveadm stop; sleep 1; fi
dovecot
mkdir -p .run
pkill -f stubs/sms_gateway.py || true
nohup python3 stubs/sms_gateway.py 8089 .run/outbox.jsonl >.run/sms_gateway.log 2>&1 &
for i in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/25 && exec 4<>/dev/tcp/127.0.0.1/110 && exec 5<>/dev/tcp/127.0.0.1/8089) 2>/dev/null && exit 0
  sleep 0.2
done
echo "hosts did not start" >&2; exit 1
