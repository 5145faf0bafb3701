#!/bin/sh
# Starts the stand-in for the forest's Active Directory domain controllers: OpenLDAP slapd (Debian package slapd)
# with a throw-away configuration and database in /tmp/hvlab-ldap, the schema ad.schema and the entries of
# seed.ldif (forest hvlab.test, domains HVLAB and CHILD), behind bind-proxy.py on 127.0.0.1:389 and on the domain
# controllers' addresses. From the seed it writes what the forest's DNS and the machines' domain membership would
# tell: /etc/hosts lines giving each computer with an enabled account its own loopback address 127.0.1.x under its
# DNS and NetBIOS names (a domain's DNS name at its domain controller), and the table /tmp/hvlab-ldap/forest.tab of
# the domains' NetBIOS names and the computers' versions and account types, which the netapi32 stand-in
# (netapi32/netapi32.c) reads. Idempotent and quick: it starts nothing when the directory already answers.
# Run as root (port 389, /etc/hosts).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
RUN=/tmp/hvlab-ldap
MARK="# forest hvlab.test (stubs/DirectoryServices)"

facts() {
  mkdir -p "$RUN"
  awk -v RS= '
    function value(name) { return match($0, "(^|\n)" name ": [^\n]*") ? substr($0, RSTART + (RSTART > 1) + length(name) + 2, RLENGTH - (RSTART > 1) - length(name) - 2) : "" }
    value("objectCategory") == "crossRef" && value("nETBIOSName") != "" { print "domain", value("dnsRoot"), value("nETBIOSName") }
    value("objectCategory") == "computer" && value("dNSHostName") != "" && int(value("userAccountControl") / 2) % 2 == 0 {
      split(value("operatingSystemVersion"), v, " "); print "computer", value("dNSHostName"), v[1], value("userAccountControl") }' "$HERE/seed.ldif" > "$RUN/forest.tab"
  # A domain controller's line (account type SERVER_TRUST_ACCOUNT) also carries its domain's DNS name.
  awk -v mark="$MARK" '$1 == "computer" { n++; dot = index($2, "."); dc = int($4 / 8192) % 2 ? " " substr($2, dot + 1) : ""
    print "127.0.1." n + 1, $2, toupper(substr($2, 1, dot - 1)) dc, mark }' "$RUN/forest.tab" > "$RUN/hosts"
  grep -v -e "$MARK" /etc/hosts > "$RUN/hosts.new" || true
  cat "$RUN/hosts" >> "$RUN/hosts.new"
  cmp -s "$RUN/hosts.new" /etc/hosts || cat "$RUN/hosts.new" > /etc/hosts
  LISTEN="127.0.0.1 $(awk '$4 != "#" { print $1 }' "$RUN/hosts" | tr '\n' ' ')"
}
answers() {
  for address in $LISTEN; do ldapsearch -x -H "ldap://$address:389" -s base -b "" defaultNamingContext >/dev/null 2>&1 || return 1; done
}
facts
answers && exit 0

# A half-started earlier run: end what it started, then begin anew.
for pid in "$RUN/slapd.pid" "$RUN/proxy.pid"; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; done
rm -rf "$RUN" && facts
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
setsid python3 "$HERE/bind-proxy.py" $LISTEN > "$RUN/proxy.log" 2>&1 < /dev/null &
echo $! > "$RUN/proxy.pid"
for i in 1 2 3 4 5 6 7 8 9 10; do answers && exit 0; sleep 0.5; done
echo "start-slapd.sh: the directory did not answer on port 389 of $LISTEN" >&2
exit 1
