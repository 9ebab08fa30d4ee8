/* Stand-in for SendARP of the Windows DLL iphlpapi.dll, built as libiphlpapi.so so that Mono
 * finds it for NetTools' DllImport("iphlpapi.dll"). It reads the kernel's ARP table
 * (/proc/net/arp, complete entries only); an address not yet there is prompted with one
 * datagram and looked up again for about a second. */
#include <arpa/inet.h>
#include <netinet/in.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

#define NO_ERROR 0
#define ERROR_BAD_NET_NAME 67
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INVALID_USER_BUFFER 1784
#define ATF_COM 0x2

/* Looks dest up in the ARP table; 1 and the six bytes in mac when a complete entry is there. */
static int arp_lookup(uint32_t dest, unsigned char mac[6])
{
    char line[256], ip[64], hw[64];
    unsigned int type, flags, m[6];
    int found = 0;
    FILE *f = fopen("/proc/net/arp", "r");
    if (!f)
        return 0;
    fgets(line, sizeof line, f); /* column titles */
    while (!found && fgets(line, sizeof line, f)) {
        struct in_addr a;
        if (sscanf(line, "%63s %x %x %63s", ip, &type, &flags, hw) != 4 || !(flags & ATF_COM))
            continue;
        if (inet_pton(AF_INET, ip, &a) != 1 || a.s_addr != dest)
            continue;
        if (sscanf(hw, "%x:%x:%x:%x:%x:%x", &m[0], &m[1], &m[2], &m[3], &m[4], &m[5]) == 6) {
            for (int i = 0; i < 6; i++)
                mac[i] = (unsigned char)m[i];
            found = 1;
        }
    }
    fclose(f);
    return found;
}

/* One datagram to the discard port makes the kernel resolve the address. */
static void prompt_arp(uint32_t dest)
{
    struct sockaddr_in to = { .sin_family = AF_INET, .sin_port = htons(9) };
    int s = socket(AF_INET, SOCK_DGRAM, 0);
    if (s < 0)
        return;
    to.sin_addr.s_addr = dest;
    sendto(s, "", 0, 0, (struct sockaddr *)&to, sizeof to);
    close(s);
}

/* DestIP and SrcIP come in network byte order, as the caller passes them. */
uint32_t SendARP(uint32_t DestIP, uint32_t SrcIP, unsigned char *pMacAddr, int32_t *PhyAddrLen)
{
    unsigned char mac[6];
    (void)SrcIP;
    if (DestIP == 0 || DestIP == INADDR_NONE || !pMacAddr || !PhyAddrLen)
        return ERROR_INVALID_PARAMETER;
    if (*PhyAddrLen < 6)
        return ERROR_INVALID_USER_BUFFER;
    if (!arp_lookup(DestIP, mac)) {
        int found = 0;
        prompt_arp(DestIP);
        for (int i = 0; i < 20 && !found; i++) {
            usleep(50000);
            found = arp_lookup(DestIP, mac);
        }
        if (!found)
            return ERROR_BAD_NET_NAME;
    }
    memcpy(pMacAddr, mac, 6);
    *PhyAddrLen = 6;
    return NO_ERROR;
}
