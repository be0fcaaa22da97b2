/*
 * Stand-in for the hand-held's Windows CE system libraries, Coredll.dll and iphlpapi.dll, which
 * cannot be had here. Built by src/LanlaNix.vbproj into libCoredll.so and libiphlpapi.so beside
 * LanlaNix.exe, where Mono finds them. Only the functions CEFunctions calls, with the argument
 * types of its declarations. It plays no sound and draws no task bar: it keeps their state.
 */
#include <ifaddrs.h>
#include <net/if.h>
#include <netinet/in.h>
#include <arpa/inet.h>
#include <netpacket/packet.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define SND_MEMORY 0x4
#define SM_CXVSCROLL 2
#define IOCTL_HAL_GET_DEVICEID 0x1010054
#define ERROR_BUFFER_OVERFLOW 0x6F
#define TASKBAR ((intptr_t)0x7A5C)

/* PlaySound: with SND_MEMORY the first argument must be a WAV image (RIFF ... WAVE). */
int PlaySound(const unsigned char *sound, void *module, int flags)
{
    (void)module;
    if (!sound || !(flags & SND_MEMORY))
        return 0;
    return memcmp(sound, "RIFF", 4) == 0 && memcmp(sound + 8, "WAVE", 4) == 0;
}

static short keyboard_shown;

short SipShowIM(short flag)
{
    keyboard_shown = flag;
    return 1;
}

static int taskbar_shown = 1;

intptr_t FindWindowW(const char *class_name, const char *window_name)
{
    (void)window_name;
    return class_name && strcmp(class_name, "HHTaskBar") == 0 ? TASKBAR : 0;
}

int ShowWindow(intptr_t hwnd, int state)
{
    if (hwnd != TASKBAR)
        return 0;
    int was = taskbar_shown;
    taskbar_shown = state != 0;
    return was;
}

/* Window styles, kept per handle and index. */
static struct { intptr_t hwnd; int index; int value; } longs[512];
static int long_count;

int GetWindowLong(intptr_t hwnd, int index)
{
    for (int i = 0; i < long_count; i++)
        if (longs[i].hwnd == hwnd && longs[i].index == index)
            return longs[i].value;
    return 0;
}

int SetWindowLong(intptr_t hwnd, int index, int value)
{
    int i = 0;
    while (i < long_count && !(longs[i].hwnd == hwnd && longs[i].index == index))
        i++;
    if (i == long_count) {
        if (long_count == (int)(sizeof longs / sizeof longs[0]))
            i = long_count - 1;
        else
            longs[long_count++] = (typeof(longs[0])){hwnd, index, 0};
    }
    int old = longs[i].value;
    longs[i].value = value;
    return old;
}

/* The width of a vertical scroll bar on the device's 240x320 screen. */
int GetSystemMetrics(int index)
{
    return index == SM_CXVSCROLL ? 13 : 0;
}

/* IOCTL_HAL_GET_DEVICEID: a DEVICE_ID record (size, preset id offset and length, platform id
 * offset and length, then the bytes), made from this machine's /etc/machine-id. */
int KernelIoControl(int code, void *in, int in_size, unsigned char *out, int out_size, int *returned)
{
    (void)in; (void)in_size;
    unsigned char id[16];
    int n = 0;
    unsigned int byte;
    FILE *f = code == IOCTL_HAL_GET_DEVICEID ? fopen("/etc/machine-id", "r") : NULL;
    if (!f)
        return 0;
    while (n < 16 && fscanf(f, "%2x", &byte) == 1)
        id[n++] = (unsigned char)byte;
    fclose(f);
    int32_t head[5] = {20 + n, 20, 10, 30, n - 10};
    if (n < 16 || !out || out_size < head[0])
        return 0;
    memcpy(out, head, sizeof head);
    memcpy(out + 20, id, n);
    if (returned)
        *returned = head[0];
    return 1;
}

/* IP_ADAPTER_INFO as CEFunctions lays it out, with this machine's pointer size. */
typedef struct { char Address[16]; } IP_ADDRESS_STRING;
typedef struct IP_ADDR_STRING {
    struct IP_ADDR_STRING *Next;
    IP_ADDRESS_STRING IpAddress, Mask;
    int Context;
} IP_ADDR_STRING;
typedef struct IP_ADAPTER_INFO {
    struct IP_ADAPTER_INFO *Next;
    int ComboIndex;
    char AdapterName[260];
    char AdapterDescription[132];
    int AddressLength;
    unsigned char Address[8];
    int Index, Type, DhcpEnabled;
    IP_ADDR_STRING *CurrentIpAddress;
    IP_ADDR_STRING IpAddressList, GatewayList, DhcpServer;
    int HaveWins;
    IP_ADDR_STRING PrimaryWinsServer, SecondaryWinsServer;
    int LeaseObtained, LeaseExpires;
} IP_ADAPTER_INFO;

/* This machine's interfaces from getifaddrs: one record for each link-layer address, with the
 * interface's first IPv4 address (0.0.0.0 when it has none). */
unsigned int GetAdaptersInfo(IP_ADAPTER_INFO *buffer, uint64_t *length)
{
    struct ifaddrs *all, *a, *b;
    if (getifaddrs(&all) != 0)
        return 1;
    uint64_t count = 0;
    for (a = all; a; a = a->ifa_next)
        if (a->ifa_addr && a->ifa_addr->sa_family == AF_PACKET)
            count++;
    if (count == 0) {
        freeifaddrs(all);
        return 232; /* ERROR_NO_DATA */
    }
    if (*length < count * sizeof(IP_ADAPTER_INFO)) {
        *length = count * sizeof(IP_ADAPTER_INFO);
        freeifaddrs(all);
        return ERROR_BUFFER_OVERFLOW;
    }
    IP_ADAPTER_INFO *info = buffer;
    memset(buffer, 0, count * sizeof(IP_ADAPTER_INFO));
    for (a = all; a; a = a->ifa_next) {
        if (!a->ifa_addr || a->ifa_addr->sa_family != AF_PACKET)
            continue;
        struct sockaddr_ll *ll = (struct sockaddr_ll *)a->ifa_addr;
        snprintf(info->AdapterName, sizeof info->AdapterName, "%s", a->ifa_name);
        snprintf(info->AdapterDescription, sizeof info->AdapterDescription, "%s", a->ifa_name);
        info->AddressLength = ll->sll_halen > 8 ? 8 : ll->sll_halen;
        memcpy(info->Address, ll->sll_addr, info->AddressLength);
        info->Index = info->ComboIndex = (int)if_nametoindex(a->ifa_name);
        info->Type = (a->ifa_flags & IFF_LOOPBACK) ? 24 : 6;
        strcpy(info->IpAddressList.IpAddress.Address, "0.0.0.0");
        strcpy(info->IpAddressList.Mask.Address, "0.0.0.0");
        for (b = all; b; b = b->ifa_next) {
            if (b->ifa_addr && b->ifa_addr->sa_family == AF_INET && strcmp(a->ifa_name, b->ifa_name) == 0) {
                inet_ntop(AF_INET, &((struct sockaddr_in *)b->ifa_addr)->sin_addr, info->IpAddressList.IpAddress.Address, 16);
                if (b->ifa_netmask)
                    inet_ntop(AF_INET, &((struct sockaddr_in *)b->ifa_netmask)->sin_addr, info->IpAddressList.Mask.Address, 16);
                break;
            }
        }
        info->CurrentIpAddress = &info->IpAddressList;
        info->Next = --count ? info + 1 : NULL;
        info++;
    }
    freeifaddrs(all);
    return 0;
}
