#!/usr/bin/env bash
# Stand-in for the Active Directory server: starts Debian's OpenLDAP server (slapd) on 127.0.0.1,
# LDAP on port 10389 and LDAPS on port 10636, with a fresh self-signed certificate and the data of data.ldif.
# Clients trust the certificate through LDAPTLS_CACERT=<this folder>/run/cert.pem.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
run="$here/run"
rootdn="cn=Administrator,ou=Users,dc=example,dc=com"

if ! command -v slapd >/dev/null || ! command -v ldapadd >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y slapd ldap-utils
fi

# Stop this script's earlier instance, if any.
if [ -f "$run/slapd.pid" ]; then
    pid=$(cat "$run/slapd.pid")
    kill "$pid" 2>/dev/null || true
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
fi
rm -rf "$run"
mkdir -p "$run/data"

openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=127.0.0.1" \
    -addext "subjectAltName=IP:127.0.0.1,DNS:localhost" \
    -keyout "$run/key.pem" -out "$run/cert.pem" 2>/dev/null
sed "s|@RUN@|$run|g" "$here/slapd.conf" > "$run/slapd.conf"

slapd -f "$run/slapd.conf" -h "ldap://127.0.0.1:10389/ ldaps://127.0.0.1:10636/"
for _ in $(seq 50); do
    ldapsearch -x -H ldap://127.0.0.1:10389 -b "" -s base >/dev/null 2>&1 && break
    sleep 0.2
done
ldapadd -x -H ldap://127.0.0.1:10389 -D "$rootdn" -w 'Admin#Pass1' -f "$here/data.ldif" >/dev/null
echo "slapd runs: ldap://127.0.0.1:10389 and ldaps://127.0.0.1:10636; LDAPTLS_CACERT=$run/cert.pem"
