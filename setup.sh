#!/usr/bin/env bash
# Installs what the programs and tests need from Debian's packages, makes xsp4 start, and starts
# MariaDB, Dovecot and Postfix on 127.0.0.1 (no systemd here). Safe to run again.
set -eu
cd "$(dirname "$0")"

need=""
for p in mono-complete mono-xsp4 mariadb-server dovecot-imapd dovecot-pop3d dovecot-lmtpd postfix; do
	dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
	printf 'postfix postfix/main_mailer_type select Local only\npostfix postfix/mailname string localhost\n' | debconf-set-selections
	apt-get update -q
	DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need
fi

# xsp4 4.2 references five Mono.Security.Protocol.Tls types that Mono 6 removed: stubs/XspTls stands in for them.
gac=/usr/lib/mono/gac/xsp4/4.2.0.0__0738eb9f132ed756
if ! mono "$gac/xsp4.exe" --version >/dev/null 2>&1; then
	tmp=$(mktemp -d)
	sn -q -k "$tmp/key.snk"
	mcs -nologo -target:library -keyfile:"$tmp/key.snk" -out:"$tmp/Mono.Security.Tls.StandIn.dll" stubs/XspTls/MonoSecurityTls.cs
	mcs -nologo -r:/usr/lib/mono/gac/Mono.Cecil/0.11.0.0__0738eb9f132ed756/Mono.Cecil.dll -out:"$tmp/Repoint.exe" stubs/XspTls/Repoint.cs
	MONO_PATH=/usr/lib/mono/gac/Mono.Cecil/0.11.0.0__0738eb9f132ed756 mono "$tmp/Repoint.exe" "$gac/xsp4.exe" "$tmp/xsp4.exe" "$tmp/Mono.Security.Tls.StandIn.dll"
	gacutil -i "$tmp/Mono.Security.Tls.StandIn.dll" >/dev/null
	cp "$tmp/xsp4.exe" "$gac/xsp4.exe"
	rm -rf "$tmp"
	mono "$gac/xsp4.exe" --version | head -1
fi

# MariaDB: the database and user of the site's settings (App_Data/settings.xml), and the schema.
service mariadb status >/dev/null 2>&1 || service mariadb start
mariadb -e "CREATE DATABASE IF NOT EXISTS webmail;
CREATE USER IF NOT EXISTS 'webmail'@'localhost' IDENTIFIED BY 'webmail';
CREATE USER IF NOT EXISTS 'webmail'@'127.0.0.1' IDENTIFIED BY 'webmail';
GRANT ALL ON *.* TO 'webmail'@'localhost'; GRANT ALL ON *.* TO 'webmail'@'127.0.0.1'; FLUSH PRIVILEGES;"
mariadb webmail < 002_WebMail/src/WebMail/App_Data/schema.sql

# Dovecot: IMAP 143, POP3 110 and LMTP 24 on 127.0.0.1, users in a passwd-file.
id vmail >/dev/null 2>&1 || useradd --system --uid 5000 --user-group --home-dir /var/mail/vhosts --shell /usr/sbin/nologin vmail
mkdir -p /var/mail/vhosts && chown vmail:vmail /var/mail/vhosts
conf_before=$(cat /etc/dovecot/local.conf 2>/dev/null || true)
cat > /etc/dovecot/local.conf <<'CONF'
protocols = imap pop3 lmtp
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
log_path = /var/log/dovecot-local.log
mail_location = maildir:~/Maildir
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%n /etc/dovecot/local.users
}
userdb {
  driver = passwd-file
  args = username_format=%n /etc/dovecot/local.users
}
namespace inbox {
  inbox = yes
  mailbox Trash {
    auto = create
  }
  mailbox Sent {
    auto = create
  }
  mailbox Drafts {
    auto = create
  }
}
service lmtp {
  inet_listener lmtp {
    address = 127.0.0.1
    port = 24
  }
}
CONF
touch /etc/dovecot/local.users
for u in alice bob carol dave; do   # the local mail users the tests log in with (password = user name)
	grep -q "^$u:" /etc/dovecot/local.users || echo "$u:{PLAIN}$u:5000:5000::/var/mail/vhosts/$u" >> /etc/dovecot/local.users
done
chown root:dovecot /etc/dovecot/local.users && chmod 640 /etc/dovecot/local.users
if ! pgrep -x dovecot >/dev/null; then dovecot -c /etc/dovecot/local.conf
elif [ "$conf_before" != "$(cat /etc/dovecot/local.conf)" ]; then doveadm -c /etc/dovecot/local.conf reload; fi

# Postfix: 127.0.0.1:25, every local recipient handed to Dovecot over LMTP.
postconf -e 'inet_interfaces = loopback-only' 'inet_protocols = ipv4' \
	'mydestination = localhost, localhost.localdomain, $myhostname' 'local_recipient_maps =' \
	'mailbox_transport = lmtp:inet:127.0.0.1:24' 'smtpd_relay_restrictions = permit_mynetworks, reject_unauth_destination' \
	'maillog_file = /var/log/postfix.log'
postfix status >/dev/null 2>&1 || service postfix start >/dev/null
