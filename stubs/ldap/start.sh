#!/usr/bin/env bash
# Stands in for the directory server (Active Directory) that 005_ZenbetraLDAP talks to: starts an
# own OpenLDAP slapd (Debian's slapd package) from a config written into DIR, never the system one.
#   start.sh DIR [HOST] [PORT] [LDIF]
# Suffix dc=zen,dc=test, admin cn=admin,dc=zen,dc=test with password "secret" (override with
# LDAP_SUFFIX, LDAP_ADMIN_PW). LDIF is loaded with slapadd before the start. The code connects on
# port 389 only, which needs root. Prints the pid of slapd (also in DIR/slapd.pid); stop it with
# kill. Exits non-zero if slapd does not answer, e.g. when HOST:PORT is taken.
set -euo pipefail
DIR=$(realpath -m "$1"); HOST=${2:-127.0.0.1}; PORT=${3:-389}; LDIF=${4:-}
SUFFIX=${LDAP_SUFFIX:-dc=zen,dc=test}; PW=${LDAP_ADMIN_PW:-secret}
HERE=$(cd "$(dirname "$0")" && pwd)
SCHEMA=/etc/ldap/schema
mkdir -p "$DIR/db"
# As a domain controller does, the root DSE names the directory's default naming context, and a
# search without a base searches under it.
printf 'dn:\ndefaultNamingContext: %s\n' "$SUFFIX" > "$DIR/rootdse.ldif"
cat > "$DIR/slapd.conf" <<CONF
include $SCHEMA/core.schema
include $SCHEMA/cosine.schema
include $HERE/ad.schema
pidfile $DIR/slapd.pid
argsfile $DIR/slapd.args
rootDSE $DIR/rootdse.ldif
defaultsearchbase "$SUFFIX"
modulepath /usr/lib/ldap
moduleload back_mdb
database mdb
suffix "$SUFFIX"
rootdn "cn=admin,$SUFFIX"
rootpw $PW
directory $DIR/db
maxsize 10485760
CONF
if [ -n "$LDIF" ]; then
  slapadd -q -f "$DIR/slapd.conf" -l "$LDIF" >"$DIR/slapadd.log" 2>&1 || { cat "$DIR/slapadd.log" >&2; exit 1; }
fi
slapd -f "$DIR/slapd.conf" -h "ldap://$HOST:$PORT/" >"$DIR/slapd.log" 2>&1 || { cat "$DIR/slapd.log" >&2; exit 1; }
for _ in $(seq 50); do
  if [ -s "$DIR/slapd.pid" ] && ldapsearch -x -H "ldap://$HOST:$PORT/" -b "" -s base >/dev/null 2>&1; then
    cat "$DIR/slapd.pid"; exit 0
  fi
  sleep 0.1
done
echo "slapd did not answer on $HOST:$PORT" >&2
[ -s "$DIR/slapd.pid" ] && kill "$(cat "$DIR/slapd.pid")" 2>/dev/null
exit 1
