#!/usr/bin/env bash
# Starts the stand-in for Active Directory: Debian's slapd with ad.schema and sample.ldif, on
# ldap://127.0.0.1:389 and ldaps://127.0.0.1:636 with a self-signed certificate that it makes
# ($DIRECTORY_RUN/cert.pem, made once and added to Mono's trust store for this user). Anonymous clients see only
# the account names, as a bind needs them. A stand-in that this script started before is stopped
# through its pid file.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=${DIRECTORY_RUN:-/tmp/security-directory}
pid=$(cat "$run/slapd.pid" 2>/dev/null || true)
if [ -n "$pid" ] && kill "$pid" 2>/dev/null; then
  for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
fi
rm -rf "$run/data" && mkdir -p "$run/data"
if [ ! -f "$run/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1 \
    -keyout "$run/key.pem" -out "$run/cert.pem" 2>/dev/null
  # A certificate of the same subject left in the store would take the new one's file with it.
  rm -f "$HOME/.config/.mono/new-certs/Trust/$(openssl x509 -hash -noout -in "$run/cert.pem").0"
  cert-sync --user "$run/cert.pem" >/dev/null
fi
cat > "$run/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $here/ad.schema
pidfile $run/slapd.pid
modulepath /usr/lib/ldap
moduleload back_mdb
TLSCertificateFile $run/cert.pem
TLSCertificateKeyFile $run/key.pem
access to attrs=userPassword by anonymous auth by * none
access to dn.base="" by * read
access to attrs=entry,objectClass,sAMAccountName,userPrincipalName by * read
access to * by users read by * none
database mdb
suffix "DC=corp,DC=local"
directory $run/data
CONF
slapadd -q -f "$run/slapd.conf" -l "$here/sample.ldif"
slapd -f "$run/slapd.conf" -h "ldap://127.0.0.1:389/ ldaps://127.0.0.1:636/"
for _ in $(seq 50); do
  ldapsearch -x -H ldap://127.0.0.1:389 -b "DC=corp,DC=local" -s base >/dev/null 2>&1 && exit 0
  sleep 0.2
done
echo "the directory stand-in did not start" >&2; exit 1
