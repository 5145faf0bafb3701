/* Stand-in for the parts of Windows' netapi32.dll the suite calls (the domain controller locator DsGetDcNameW, the
 * workstation query NetWkstaGetInfo, the browser service's NetServerEnum and NetApiBufferFree), which Mono cannot
 * load off Windows; Mono's dllmap points "netapi32.dll" here. Only the entry points the suite calls.
 * Names resolve as in the forest's DNS; here through /etc/hosts, which stubs/DirectoryServices/start-slapd.sh fills
 * (a domain's DNS name at its domain controller, each computer at its own loopback address, reverse lookup giving
 * its DNS name). The directory facts a machine would learn from its domain (NetBIOS names of the domains, the
 * domain's computers with their version and account type) come from the table FOREST_TABLE, which start-slapd.sh
 * writes from the seed of the directory:  "domain <dnsRoot> <nETBIOSName>"  and
 * "computer <dNSHostName> <operatingSystemVersion major.minor> <userAccountControl>", one a line.
 * A domain found by its DNS or NetBIOS name gives a controller named by the domain's DNS name and reached at the
 * address it resolves to; an unknown one ERROR_NO_SUCH_DOMAIN. Built by AccountManagement.vbproj. */
#include <arpa/inet.h>
#include <ctype.h>
#include <netdb.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>

#define FOREST_TABLE "/tmp/hvlab-ldap/forest.tab"

typedef uint16_t WCHAR;

typedef struct {
    WCHAR *DomainControllerName;
    WCHAR *DomainControllerAddress;
    uint32_t DomainControllerAddressType;
    unsigned char DomainGuid[16];
    WCHAR *DomainName;
    WCHAR *DnsForestName;
    uint32_t Flags;
    WCHAR *DcSiteName;
    WCHAR *ClientSiteName;
} DOMAIN_CONTROLLER_INFOW;

typedef struct { uint32_t platform_id; WCHAR *computername, *langroup; uint32_t ver_major, ver_minor; } WKSTA_INFO_100;
typedef struct { uint32_t platform_id; WCHAR *name; } SERVER_INFO_100;
typedef struct { uint32_t platform_id; WCHAR *name; uint32_t version_major, version_minor, type; WCHAR *comment; } SERVER_INFO_101;

#define ERROR_BAD_NETPATH 53
#define ERROR_INVALID_LEVEL 124
#define ERROR_NO_BROWSER_SERVERS_FOUND 6118
#define PLATFORM_ID_NT 500
#define SV_TYPE_WORKSTATION 0x1
#define SV_TYPE_SERVER 0x2
#define SV_TYPE_DOMAIN_CTRL 0x8
#define SV_TYPE_NT 0x1000
#define SV_TYPE_SERVER_NT 0x8000
#define SV_TYPE_DOMAIN_ENUM 0x80000000u
#define UF_ACCOUNTDISABLE 0x2
#define UF_SERVER_TRUST_ACCOUNT 0x2000
#define ERROR_INVALID_PARAMETER 87
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_NO_SUCH_DOMAIN 1355
#define DS_INET_ADDRESS 1
#define DS_PDC_FLAG 0x1
#define DS_DS_FLAG 0x10
#define DS_DNS_CONTROLLER_FLAG 0x20000000
#define DS_DNS_DOMAIN_FLAG 0x40000000

/* Buffers handed out carry this mark just before them, so NetApiBufferFree frees only what came from here. */
static const uint64_t MARK = 0x4e45544150494255ULL;

static size_t wlen(const WCHAR *s) { size_t n = 0; while (s && s[n]) n++; return n; }

/* The name as ASCII, without a leading "\\\\"; 0 when it is empty or too long. */
static int narrow(const WCHAR *name, char *to, size_t size)
{
    size_t n = wlen(name), i;
    while (n >= 2 && name[0] == '\\' && name[1] == '\\') name += 2, n -= 2;
    if (n == 0 || n >= size) return 0;
    for (i = 0; i <= n; i++) to[i] = name[i] < 0x80 ? (char)name[i] : '?';
    return 1;
}

/* Buffers are mapped in the low 2 GB, as in the 32-bit process the callers were written for: they step through an
 * array of records with IntPtr.ToInt32, which keeps only the low 32 bits of an address. */
static void *allocate(size_t size)
{
    size += 2 * sizeof(uint64_t);
    uint64_t *block = mmap(NULL, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (block == MAP_FAILED) return NULL;
    block[0] = MARK;
    block[1] = size;
    return block + 2;
}

/* The table's line "<kind> <key> <value> ..." whose field number 'field' (1 = key) equals 'text' (case-insensitive),
 * from line *from on; its fields in f1..f3. Returns the line's number + 1, or 0 when none is left. */
static int find(const char *kind, int field, const char *text, int from, char *f1, char *f2, char *f3)
{
    FILE *table = fopen(FOREST_TABLE, "r");
    char line[512], k[32], v[3][256];
    int number = 0, found = 0;
    if (!table) return 0;
    while (!found && fgets(line, sizeof line, table)) {
        v[2][0] = 0;
        if (number++ >= from && sscanf(line, "%31s %255s %255s %255s", k, v[0], v[1], v[2]) >= 3 && !strcmp(k, kind)
            && (!text || !strcasecmp(v[field - 1], text))) {
            strcpy(f1, v[0]); strcpy(f2, v[1]); strcpy(f3, v[2]);
            found = number;
        }
    }
    fclose(table);
    return found;
}

/* The NetBIOS name of the domain whose DNS name 'dns' ends with (after the first label of a host name). */
static int domain_of_host(const char *dns, char *netbios)
{
    char root[256], extra[256];
    const char *suffix = strchr(dns, '.');
    return suffix && find("domain", 1, suffix + 1, 0, root, netbios, extra);
}

static void upper(char *s) { for (; *s; s++) *s = (char)toupper((unsigned char)*s); }

static WCHAR *put(WCHAR *to, const char *prefix, const char *text)
{
    while (*prefix) *to++ = (unsigned char)*prefix++;
    while (*text) *to++ = (unsigned char)*text++;
    *to++ = 0;
    return to;
}

uint32_t DsGetDcNameW(const WCHAR *computerName, const WCHAR *domainName, void *domainGuid, const WCHAR *siteName,
                      uint32_t flags, DOMAIN_CONTROLLER_INFOW **info)
{
    char domain[256], address[INET6_ADDRSTRLEN], netbios[256], extra[256];
    struct addrinfo hints = {0}, *found;
    size_t n;
    if (!info || !narrow(domainName, domain, sizeof domain)) return ERROR_INVALID_PARAMETER;
    /* A NetBIOS domain name stands for the DNS name of its domain. */
    if (!strchr(domain, '.')) find("domain", 2, domain, 0, domain, netbios, extra);
    n = strlen(domain);
    hints.ai_family = AF_INET;
    if (getaddrinfo(domain, NULL, &hints, &found) != 0) return ERROR_NO_SUCH_DOMAIN;
    inet_ntop(AF_INET, &((struct sockaddr_in *)found->ai_addr)->sin_addr, address, sizeof address);
    freeaddrinfo(found);

    DOMAIN_CONTROLLER_INFOW *dc = allocate(sizeof(DOMAIN_CONTROLLER_INFOW) + 2 * (3 * n + strlen(address) + 10));
    if (!dc) return ERROR_NOT_ENOUGH_MEMORY;
    WCHAR *text = (WCHAR *)(dc + 1);
    dc->DomainControllerName = text;
    text = put(text, "\\\\", domain);
    dc->DomainControllerAddress = text;
    text = put(text, "\\\\", address);
    dc->DomainName = text;
    put(text, "", domain);
    dc->DomainControllerAddressType = DS_INET_ADDRESS;
    dc->Flags = DS_PDC_FLAG | DS_DS_FLAG | DS_DNS_CONTROLLER_FLAG | DS_DNS_DOMAIN_FLAG;
    *info = dc;
    return 0;
}

uint32_t DsGetDcName(const WCHAR *computerName, const WCHAR *domainName, void *domainGuid, const WCHAR *siteName,
                     uint32_t flags, DOMAIN_CONTROLLER_INFOW **info)
{
    return DsGetDcNameW(computerName, domainName, domainGuid, siteName, flags, info);
}

/* Level 100 of the named computer (host name, DNS name or IPv4 address): its NetBIOS name and domain, from the DNS
 * name its address resolves back to. A name that does not resolve to a computer of the forest: ERROR_BAD_NETPATH.
 * The caller's Declare hands its ByVal String over as VBByRefStr, which Mono passes as 8-bit text whatever the
 * character set, so the name is read as such. */
uint32_t NetWkstaGetInfo(const char *serverName, uint32_t level, WKSTA_INFO_100 **buffer)
{
    char dns[NI_MAXHOST], netbios[256], version[256], flags[256];
    const char *name = serverName ? serverName + strspn(serverName, "\\") : "";
    struct addrinfo hints = {0}, *found;
    unsigned major = 0, minor = 0;
    if (!buffer) return ERROR_INVALID_PARAMETER;
    if (level != 100) return ERROR_INVALID_LEVEL;
    hints.ai_family = AF_INET;
    if (!*name || getaddrinfo(name, NULL, &hints, &found) != 0) return ERROR_BAD_NETPATH;
    int named = getnameinfo(found->ai_addr, found->ai_addrlen, dns, sizeof dns, NULL, 0, NI_NAMEREQD);
    freeaddrinfo(found);
    if (named != 0 || !find("computer", 1, dns, 0, dns, version, flags) || !domain_of_host(dns, netbios)) return ERROR_BAD_NETPATH;
    sscanf(version, "%u.%u", &major, &minor);
    *strchr(dns, '.') = 0;
    upper(dns);
    WKSTA_INFO_100 *w = allocate(sizeof(WKSTA_INFO_100) + 2 * (strlen(dns) + strlen(netbios) + 2));
    if (!w) return ERROR_NOT_ENOUGH_MEMORY;
    w->platform_id = PLATFORM_ID_NT;
    w->computername = (WCHAR *)(w + 1);
    w->langroup = put(w->computername, "", dns);
    put(w->langroup, "", netbios);
    w->ver_major = major;
    w->ver_minor = minor;
    *buffer = w;
    return 0;
}

/* The browser service's list (levels 100 and 101): the forest's domains (SV_TYPE_DOMAIN_ENUM), or the computers of
 * the domain named by its NetBIOS name that have an enabled account, domain controllers with SV_TYPE_DOMAIN_CTRL.
 * All of them in one buffer; the server name and resume handle are not used. The callers hand the domain over with
 * Marshal.StringToHGlobalAuto, which writes 8-bit text under Mono off Windows, so it is read as such. */
uint32_t NetServerEnum(const WCHAR *serverName, uint32_t level, void **buffer, int32_t prefMaxLen, uint32_t *entriesRead,
                       uint32_t *totalEntries, uint32_t serverType, const char *domain, uint32_t *resumeHandle)
{
    char wanted[256], key[256], value[256], flags[256], names[64][256];
    uint32_t versions[64], types[64], count = 0, i;
    size_t record = level == 100 ? sizeof(SERVER_INFO_100) : sizeof(SERVER_INFO_101), text = 0;
    int line = 0;
    if (!buffer || !entriesRead || !totalEntries) return ERROR_INVALID_PARAMETER;
    if (level != 100 && level != 101) return ERROR_INVALID_LEVEL;
    if (serverType == SV_TYPE_DOMAIN_ENUM) {
        while (count < 64 && (line = find("domain", 1, NULL, line, key, names[count], flags))) {
            versions[count] = 0;
            types[count++] = SV_TYPE_DOMAIN_ENUM;
        }
    } else {
        if (!domain || !*domain || strlen(domain) >= sizeof wanted) return ERROR_NO_BROWSER_SERVERS_FOUND;
        strcpy(wanted, domain);
        while (count < 64 && (line = find("computer", 1, NULL, line, key, value, flags))) {
            unsigned major = 0, minor = 0, account = (unsigned)strtoul(flags, NULL, 10);
            if (account & UF_ACCOUNTDISABLE || !domain_of_host(key, names[count]) || strcasecmp(names[count], wanted)) continue;
            uint32_t type = SV_TYPE_WORKSTATION | SV_TYPE_SERVER | SV_TYPE_NT | SV_TYPE_SERVER_NT
                            | (account & UF_SERVER_TRUST_ACCOUNT ? SV_TYPE_DOMAIN_CTRL : 0);
            if (!(type & serverType)) continue;
            sscanf(value, "%u.%u", &major, &minor);
            *strchr(key, '.') = 0;
            upper(key);
            strcpy(names[count], key);
            versions[count] = major << 16 | minor;
            types[count++] = type;
        }
        if (count == 0) return ERROR_NO_BROWSER_SERVERS_FOUND;
    }
    for (i = 0; i < count; i++) text += 2 * (strlen(names[i]) + 2);
    char *block = allocate(count * record + text + 2);
    if (!block) return ERROR_NOT_ENOUGH_MEMORY;
    WCHAR *to = (WCHAR *)(block + count * record);
    for (i = 0; i < count; i++) {
        WCHAR *name = to;
        to = put(to, "", names[i]);
        if (level == 100) {
            SERVER_INFO_100 *s = (SERVER_INFO_100 *)block + i;
            s->platform_id = PLATFORM_ID_NT;
            s->name = name;
        } else {
            SERVER_INFO_101 *s = (SERVER_INFO_101 *)block + i;
            s->platform_id = PLATFORM_ID_NT;
            s->name = name;
            s->version_major = versions[i] >> 16;
            s->version_minor = versions[i] & 0xffff;
            s->type = types[i];
            s->comment = to;
            to = put(to, "", "");
        }
    }
    *buffer = block;
    *entriesRead = *totalEntries = count;
    return 0;
}

uint32_t NetApiBufferFree(void *buffer)
{
    uint64_t *block = (uint64_t *)buffer - 2;
    if (!buffer || block[0] != MARK) return ERROR_INVALID_PARAMETER;
    block[0] = 0;
    munmap(block, block[1]);
    return 0;
}
