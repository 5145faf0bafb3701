#!/usr/bin/env python3
# Stand-in for Active Directory's simple-bind names: AD accepts DOMAIN\user, user@domain and a bare user name
# where OpenLDAP wants a DN. Listens on port 389 of 127.0.0.1 and of the addresses given (the domain controllers'), where the suite's LDAP clients connect, and hands every
# message on to slapd (127.0.0.1:3890) and back unchanged, except that such a bind name becomes the DN of the
# account it names, looked up in the directory (the domain's crossRef by nETBIOSName or dnsRoot gives its
# naming context, where sAMAccountName or userPrincipalName gives the account). An unknown account binds as a
# DN that does not exist, so slapd answers invalid credentials as AD does. A search based at "RootDSE", which
# Mono's DirectoryEntry sends for LDAP://server/RootDSE where ADSI reads the root DSE, reads the root DSE.
# Started by start-slapd.sh.
import asyncio
import subprocess
import sys

LISTEN, UPSTREAM = (sys.argv[1:] or ['127.0.0.1'], 389), ('127.0.0.1', 3890)


def encode_length(n):
    if n < 0x80:
        return bytes([n])
    b = n.to_bytes((n.bit_length() + 7) // 8, 'big')
    return bytes([0x80 | len(b)]) + b


def tlv(tag, body):
    return bytes([tag]) + encode_length(len(body)) + body


def parse(buf, i):
    """The BER element at i: its tag, where its contents start and where it ends."""
    tag, n, i = buf[i], buf[i + 1], i + 2
    if n & 0x80:
        k = n & 0x7f
        n, i = int.from_bytes(buf[i:i + k], 'big'), i + k
    return tag, i, i + n


def escape(value):
    return ''.join('\\%02x' % ord(c) if c in '*()\\\0' else c for c in value)


def search(base, scope, flt, attr):
    out = subprocess.run(['ldapsearch', '-x', '-LLL', '-o', 'ldif-wrap=no', '-H', 'ldap://%s:%d' % UPSTREAM,
                          '-s', scope, '-b', base, flt, attr], capture_output=True, text=True).stdout
    key = ('dn' if attr == '1.1' else attr).lower() + ': '
    return [line[len(key):] for line in out.splitlines() if line.lower().startswith(key)]


def account_dn(name):
    if '\\' in name:
        domain, user = name.split('\\', 1)
        crossref = '(nETBIOSName=%s)' % escape(domain)
    elif '@' in name:
        user, domain = name.split('@', 1)
        crossref = '(dnsRoot=%s)' % escape(domain)
    else:
        user, crossref = name, None
    if crossref:
        config = search('', 'base', '(objectClass=*)', 'configurationNamingContext')
        contexts = search('CN=Partitions,' + config[0], 'one', '(&(objectCategory=crossRef)%s)' % crossref, 'nCName') if config else []
    else:
        contexts = search('', 'base', '(objectClass=*)', 'defaultNamingContext')
    for context in contexts:
        found = search(context, 'sub', '(|(sAMAccountName=%s)(userPrincipalName=%s))' % (escape(user), escape(name)), '1.1')
        if found:
            return found[0]
    return 'CN=%s,CN=Unknown Accounts' % escape(name).replace(',', '\\2c')


def rewrite(msg):
    _, i, end = parse(msg, 0)          # LDAPMessage
    _, _, k = parse(msg, i)            # messageID
    if msg[k] == 0x63:                 # SearchRequest
        _, s, send = parse(msg, k)
        _, o, oend = parse(msg, s)     # baseObject
        if msg[o:oend].lower() != b'rootdse':
            return msg
        return tlv(0x30, msg[i:k] + tlv(0x63, tlv(0x04, b'') + msg[oend:send]) + msg[send:end])
    if msg[k] != 0x60:                 # not a BindRequest
        return msg
    _, b, bend = parse(msg, k)
    _, _, vend = parse(msg, b)         # version
    _, n, nend = parse(msg, vend)      # name
    name = msg[n:nend].decode('utf-8')
    if not name or '=' in name:
        return msg
    bind = tlv(0x60, msg[b:vend] + tlv(0x04, account_dn(name).encode('utf-8')) + msg[nend:bend])
    return tlv(0x30, msg[i:k] + bind + msg[bend:end])


async def client_to_server(reader, writer):
    try:
        while True:
            head = await reader.readexactly(2)
            extra = await reader.readexactly(head[1] & 0x7f) if head[1] & 0x80 else b''
            size = int.from_bytes(extra, 'big') if extra else head[1]
            writer.write(rewrite(head + extra + await reader.readexactly(size)))
            await writer.drain()
    except (asyncio.IncompleteReadError, ConnectionError):
        pass
    finally:
        writer.close()


async def server_to_client(reader, writer):
    try:
        while data := await reader.read(65536):
            writer.write(data)
            await writer.drain()
    except ConnectionError:
        pass
    finally:
        writer.close()


async def serve(client_reader, client_writer):
    server_reader, server_writer = await asyncio.open_connection(*UPSTREAM)
    await asyncio.gather(client_to_server(client_reader, server_writer), server_to_client(server_reader, client_writer))


async def main():
    server = await asyncio.start_server(serve, *LISTEN)
    async with server:
        await server.serve_forever()

asyncio.run(main())
