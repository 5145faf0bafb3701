/* Stand-in for the domain controller locator of Windows' netapi32.dll (DsGetDcNameW and NetApiBufferFree), which
 * Mono cannot load off Windows; Mono's dllmap points "netapi32.dll" here. Only the entry points the suite calls.
 * A domain's DNS name resolves to its domain controllers (as AD's DNS answers it; here through /etc/hosts, which
 * stubs/DirectoryServices/start-slapd.sh fills), so the controller found is named by the domain name and reached at
 * the address it resolves to. An unresolvable domain gives ERROR_NO_SUCH_DOMAIN. Built by AccountManagement.vbproj. */
#include <arpa/inet.h>
#include <netdb.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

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
    char domain[256], address[INET6_ADDRSTRLEN];
    struct addrinfo hints = {0}, *found;
    size_t n = wlen(domainName), i;
    if (!info || n == 0 || n >= sizeof domain) return ERROR_INVALID_PARAMETER;
    for (i = 0; i <= n; i++) domain[i] = domainName[i] < 0x80 ? (char)domainName[i] : '?';
    hints.ai_family = AF_INET;
    if (getaddrinfo(domain, NULL, &hints, &found) != 0) return ERROR_NO_SUCH_DOMAIN;
    inet_ntop(AF_INET, &((struct sockaddr_in *)found->ai_addr)->sin_addr, address, sizeof address);
    freeaddrinfo(found);

    uint64_t *block = calloc(1, sizeof(uint64_t) + sizeof(DOMAIN_CONTROLLER_INFOW) + 2 * (3 * n + strlen(address) + 10));
    if (!block) return ERROR_NOT_ENOUGH_MEMORY;
    block[0] = MARK;
    DOMAIN_CONTROLLER_INFOW *dc = (DOMAIN_CONTROLLER_INFOW *)(block + 1);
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

uint32_t NetApiBufferFree(void *buffer)
{
    uint64_t *block = (uint64_t *)buffer - 1;
    if (!buffer || block[0] != MARK) return ERROR_INVALID_PARAMETER;
    block[0] = 0;
    free(block);
    return 0;
}
