#!/bin/sh
# Starts the stand-in for the forest's Active Directory domain controllers: OpenLDAP slapd (Debian package slapd)
# with a throw-away configuration and database in /tmp/hvlab-ldap, the schema ad.schema and the entries of
# seed.ldif (forest hvlab.test, domains HVLAB and CHILD), behind bind-proxy.py on 127.0.0.1:389, and makes the
# forest's domain and host names resolve to this machine in /etc/hosts. Idempotent and quick: it does nothing
# when the directory already answers. Run as root (port 389, /etc/hosts).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
RUN=/tmp/hvlab-ldap
NAMES="hvlab.test dc01.hvlab.test DC01 hv01.hvlab.test HV01 hv02.hvlab.test HV02 child.hvlab.test dc02.child.hvlab.test DC02 hv03.child.hvlab.test HV03"

grep -q " dc01.hvlab.test " /etc/hosts || echo "127.0.0.1 $NAMES" >> /etc/hosts
answers() { ldapsearch -x -H ldap://127.0.0.1:389 -s base -b "" defaultNamingContext >/dev/null 2>&1; }
answers && exit 0

# A half-started earlier run: end what it started, then begin anew.
for pid in "$RUN/slapd.pid" "$RUN/proxy.pid"; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; done
rm -rf "$RUN" && mkdir -p "$RUN"
CONF="CN=Configuration,DC=hvlab,DC=test"
cat > "$RUN/rootdse.ldif" <<LDIF
dn:
defaultNamingContext: DC=hvlab,DC=test
rootDomainNamingContext: DC=hvlab,DC=test
configurationNamingContext: $CONF
dNSHostName: dc01.hvlab.test
LDIF
{
  echo "include /etc/ldap/schema/core.schema"
  echo "include /etc/ldap/schema/cosine.schema"
  echo "include /etc/ldap/schema/inetorgperson.schema"
  echo "include $HERE/ad.schema"
  echo "pidfile $RUN/slapd.pid"
  echo "modulepath /usr/lib/ldap"
  echo "moduleload back_mdb"
  echo "rootDSE $RUN/rootdse.ldif"
  echo "access to attrs=userPassword by anonymous auth by self read by * none"
  echo "access to * by * read"
  # The naming contexts under DC=hvlab,DC=test come first, each in its own database, as AD's partitions.
  for suffix in "$CONF" "DC=child,DC=hvlab,DC=test" "DC=hvlab,DC=test"; do
    dir="$RUN/$(echo "$suffix" | tr -c 'A-Za-z0-9\n' _)"
    mkdir -p "$dir"
    printf 'database mdb\nsuffix "%s"\ndirectory %s\nmaxsize 10485760\n' "$suffix" "$dir"
  done
} > "$RUN/slapd.conf"
# Each entry goes to the database of its naming context (the longest suffix its DN ends with).
for suffix in "$CONF" "DC=child,DC=hvlab,DC=test" "DC=hvlab,DC=test"; do
  awk -v RS= -v ORS='\n\n' -v s="$suffix" '
    { dn = tolower($0); sub(/^(#[^\n]*\n)*dn: /, "", dn); sub(/\n.*/, "", dn)
      n = tolower(s); c = tolower("CN=Configuration,DC=hvlab,DC=test"); k = tolower("DC=child,DC=hvlab,DC=test")
      own = (dn ~ (c "$")) ? c : (dn ~ (k "$")) ? k : tolower("DC=hvlab,DC=test")
      if (own == n) print }' "$HERE/seed.ldif" > "$RUN/seed.part.ldif"
  slapadd -q -f "$RUN/slapd.conf" -b "$suffix" -l "$RUN/seed.part.ldif"
done
slapd -h "ldap://127.0.0.1:3890/" -f "$RUN/slapd.conf"
setsid python3 "$HERE/bind-proxy.py" > "$RUN/proxy.log" 2>&1 < /dev/null &
echo $! > "$RUN/proxy.pid"
for i in 1 2 3 4 5 6 7 8 9 10; do answers && exit 0; sleep 0.5; done
echo "start-slapd.sh: the directory did not answer on 127.0.0.1:389" >&2
exit 1
