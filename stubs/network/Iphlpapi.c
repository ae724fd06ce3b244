/* Stand-in for the IP Helper API (Iphlpapi.dll) of a 32-bit Windows CE handheld: only
 * GetAdaptersInfo, the call clsNetworkAdapters makes. It lists this machine's network interfaces
 * (if_nameindex, getifaddrs; loopback included) as 640-byte IP_ADAPTER_INFO records, one after
 * another in the caller's buffer, in the 32-bit layout whose offsets clsNetworkAdapters.vb reads.
 * The records' pointers are 32 bits wide, so the buffer must lie below 2^31, as all user memory of
 * the handheld does (see mono-lowmem.c). Mono finds it as libIphlpapi.so on LD_LIBRARY_PATH. */
#define _GNU_SOURCE
#include <arpa/inet.h>
#include <ifaddrs.h>
#include <net/if.h>
#include <net/if_arp.h>
#include <netpacket/packet.h>
#include <stdint.h>
#include <string.h>

#define RECORD_SIZE 640
#define ERROR_SUCCESS 0
#define ERROR_BUFFER_OVERFLOW 111
#define MIB_IF_TYPE_OTHER 1
#define MIB_IF_TYPE_ETHERNET 6
#define MIB_IF_TYPE_LOOPBACK 24

static void put32(uint8_t *at, uint32_t value)
{
    memcpy(at, &value, 4);
}

/* Fills one record: the name (also as description), the hardware address and type (AF_PACKET),
 * the index, and the first IPv4 address and mask ("0.0.0.0" where there is none); the rest zero. */
static void fill_record(uint8_t *record, const struct if_nameindex *name, struct ifaddrs *addrs)
{
    struct ifaddrs *a;
    int have_ipv4 = 0;

    strncpy((char *)record + 8, name->if_name, 259);
    strncpy((char *)record + 268, name->if_name, 131);
    put32(record + 412, name->if_index);
    put32(record + 416, MIB_IF_TYPE_OTHER);
    put32(record + 424, (uint32_t)(uintptr_t)(record + 428)); /* CurrentIpAddress: IpAddressList */
    strcpy((char *)record + 432, "0.0.0.0");
    strcpy((char *)record + 448, "0.0.0.0");
    for (a = addrs; a; a = a->ifa_next) {
        if (!a->ifa_addr || strcmp(a->ifa_name, name->if_name))
            continue;
        if (a->ifa_addr->sa_family == AF_PACKET) {
            struct sockaddr_ll *link = (struct sockaddr_ll *)a->ifa_addr;
            int length = link->sll_halen > 8 ? 8 : link->sll_halen;
            put32(record + 400, length);
            memcpy(record + 404, link->sll_addr, length);
            put32(record + 416, link->sll_hatype == ARPHRD_ETHER ? MIB_IF_TYPE_ETHERNET
                              : link->sll_hatype == ARPHRD_LOOPBACK ? MIB_IF_TYPE_LOOPBACK : MIB_IF_TYPE_OTHER);
        } else if (a->ifa_addr->sa_family == AF_INET && !have_ipv4) {
            have_ipv4 = 1;
            inet_ntop(AF_INET, &((struct sockaddr_in *)a->ifa_addr)->sin_addr, (char *)record + 432, 16);
            inet_ntop(AF_INET, &((struct sockaddr_in *)a->ifa_netmask)->sin_addr, (char *)record + 448, 16);
        }
    }
}

/* With a length too small for every record, writes the length needed and returns
 * ERROR_BUFFER_OVERFLOW; otherwise fills the buffer. Next (offset 0) points at the following
 * record, 0 at the last. */
int GetAdaptersInfo(uint8_t *info, uint32_t *length)
{
    struct if_nameindex *names = if_nameindex(), *name;
    struct ifaddrs *addrs = NULL;
    uint32_t count = 0;
    uint8_t *record = info;

    for (name = names; name && name->if_index; name++)
        count++;
    if (!info || *length < count * RECORD_SIZE) {
        *length = count * RECORD_SIZE;
        if_freenameindex(names);
        return ERROR_BUFFER_OVERFLOW;
    }
    memset(info, 0, count * RECORD_SIZE);
    getifaddrs(&addrs);
    for (name = names; name && name->if_index; name++, record += RECORD_SIZE) {
        if (name[1].if_index)
            put32(record, (uint32_t)(uintptr_t)(record + RECORD_SIZE));
        fill_record(record, name, addrs);
    }
    freeifaddrs(addrs);
    if_freenameindex(names);
    return ERROR_SUCCESS;
}
