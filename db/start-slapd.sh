#!/bin/bash
# Starts this repository's own slapd (config and data in .data/slapd) on 127.0.0.1 at the LDAPPort (plain,
# StartTLS) and LDAPSPort (TLS) that web/web.config sets, and loads db/directory.ldif afresh under
# dc=galtevio,dc=test (admin cn=admin,dc=galtevio,dc=test, password admin-secret). Its TLS certificate is a
# self-signed one made at the first start and added to this user's Mono trust store (cert-sync --user).
set -euo pipefail
cd "$(dirname "$0")/.."
DIR="$PWD/.data/slapd"
setting() { sed -n "s/.*key=\"$1\" value=\"\([^\"]*\)\".*/\1/p" web/web.config; }
PORT=$(setting LDAPPort); SPORT=$(setting LDAPSPort)

if [ ! -x /usr/sbin/slapd ] || [ ! -x /usr/bin/ldapsearch ]; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y slapd ldap-utils
fi
PID=$(cat "$DIR/slapd.pid" 2>/dev/null || true)
if [ -n "$PID" ] && grep -qs "$DIR/slapd.conf" "/proc/$PID/cmdline"; then
    kill "$PID"; while [ -d "/proc/$PID" ]; do sleep 0.2; done
fi
rm -rf "$DIR/db" && mkdir -p "$DIR/db"
if [ ! -f "$DIR/cert.pem" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=127.0.0.1 \
        -keyout "$DIR/key.pem" -out "$DIR/cert.pem" 2>/dev/null
fi
# Certificates of 127.0.0.1 that earlier checkouts' slapd left in the store would stand beside this one.
# (certs/ holds them in DER, new-certs/ in PEM under the subject's hash.)
for f in "${XDG_CONFIG_HOME:-$HOME/.config}"/.mono/{certs,new-certs}/Trust/*; do
    for form in DER PEM; do
        [ -f "$f" ] && openssl x509 -inform $form -noout -subject -in "$f" 2>/dev/null | grep -q 'CN *= *127\.0\.0\.1$' && rm -f "$f"
    done
done
cert-sync --quiet --user "$DIR/cert.pem"
cat > "$DIR/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $DIR/slapd.pid
TLSCertificateFile $DIR/cert.pem
TLSCertificateKeyFile $DIR/key.pem
database mdb
suffix "dc=galtevio,dc=test"
rootdn "cn=admin,dc=galtevio,dc=test"
rootpw admin-secret
directory $DIR/db
access to attrs=userPassword by anonymous auth by * none
access to * by * read
CONF
slapadd -f "$DIR/slapd.conf" -l db/directory.ldif 2>"$DIR/slapadd.log" || { cat "$DIR/slapadd.log" >&2; exit 1; }
/usr/sbin/slapd -f "$DIR/slapd.conf" -h "ldap://127.0.0.1:$PORT/ ldaps://127.0.0.1:$SPORT/"
for _ in $(seq 40); do
    ldapsearch -x -H "ldap://127.0.0.1:$PORT" -b dc=galtevio,dc=test -s base >/dev/null 2>&1 && break; sleep 0.25
done
ldapsearch -x -H "ldap://127.0.0.1:$PORT" -b dc=galtevio,dc=test -s base >/dev/null
echo "slapd ready on 127.0.0.1:$PORT (LDAP) and :$SPORT (LDAPS)."
