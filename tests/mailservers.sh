#!/usr/bin/env bash
# Local mail servers for the tests: Debian's postfix (SMTP on 127.0.0.1:25) and dovecot (POP3 on
# 127.0.0.1:110), with the mailboxes alice@localhost and bob@localhost (password "secret") emptied.
set -eu
need=""
command -v mono >/dev/null || need="$need mono-runtime mono-devel"
command -v postfix >/dev/null || need="$need postfix"
[ -x /usr/sbin/dovecot ] && [ -e /usr/lib/dovecot/pop3 ] || need="$need dovecot-pop3d"
if [ -n "$need" ]; then
  export DEBIAN_FRONTEND=noninteractive
  echo "postfix postfix/main_mailer_type select Local only" | debconf-set-selections
  apt-get update -qq
  apt-get install -y -qq --no-install-recommends $need >/dev/null
fi
postconf -e "inet_interfaces = loopback-only" "mydestination = localhost" "myhostname = localhost" \
  "inet_protocols = ipv4" "message_size_limit = 20480000" "mailbox_size_limit = 0" \
  "home_mailbox = Maildir/"
cat > /etc/dovecot/local.conf <<'CONF'
protocols = pop3
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_username_format = %n
mail_location = maildir:~/Maildir
CONF
for u in alice bob; do
  id "$u" >/dev/null 2>&1 || useradd -m -s /bin/false "$u"
  echo "$u:secret" | chpasswd
  rm -rf "/home/$u/Maildir"
  install -d -o "$u" -m 700 "/home/$u/Maildir" "/home/$u/Maildir/cur" "/home/$u/Maildir/new" "/home/$u/Maildir/tmp"
done
if postfix status >/dev/null 2>&1; then postfix reload >/dev/null 2>&1; else postfix start >/dev/null 2>&1; fi
if pgrep -x dovecot >/dev/null; then doveadm reload; else dovecot; fi
for i in $(seq 1 30); do
  (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/110) 2>/dev/null && exit 0
  sleep 1
done
echo "mail servers did not start" >&2; exit 1
