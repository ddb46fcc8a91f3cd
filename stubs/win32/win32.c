/*
 * Stand-in for the Windows DLLs that the code declares (kernel32, shlwapi, iphlpapi) and for the
 * third-party GetCPU.dll. Only the entry points that the code calls are here, each doing its work
 * from Linux: statvfs, sysinfo, uname, getifaddrs, /proc/mounts and /proc/cpuinfo. Mono maps the
 * DLL names to this library through the dllmap entries in each assembly's .config file.
 */
#define _GNU_SOURCE
#include <ifaddrs.h>
#include <mntent.h>
#include <net/if.h>
#include <net/if_arp.h>
#include <netinet/in.h>
#include <arpa/inet.h>
#include <linux/if_packet.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/statvfs.h>
#include <sys/sysinfo.h>
#include <sys/utsname.h>
#include <unistd.h>

#define ERROR_BUFFER_OVERFLOW 111
#define ERROR_NO_DATA 232
#define NOT_AVAILABLE "Not available"

/* ---------- kernel32 ---------- */

void RtlMoveMemory(void *dest, const void *source, size_t size) { memmove(dest, source, size); }

/* A drive letter has no meaning here: "C:" and "C:\" stand for the root, as MONO_IOMAP reads them. */
static const char *unix_path(const char *path)
{
    if (path == NULL || *path == 0) return ".";
    if (path[0] && path[1] == ':') return (path[2] == 0 || path[3] == 0) ? "/" : path + 2;
    return path;
}

/* DRIVE_NO_ROOT_DIR 1, FIXED 3, REMOTE 4, CDROM 5, RAMDISK 6, UNKNOWN 0 for pseudo file systems. */
int GetDriveTypeA(const char *root)
{
    char dir[4096];
    int type = 1;
    snprintf(dir, sizeof dir, "%s", unix_path(root));
    size_t n = strlen(dir);
    while (n > 1 && dir[n - 1] == '/') dir[--n] = 0;
    FILE *f = setmntent("/proc/mounts", "r");
    struct mntent *m;
    while (f && (m = getmntent(f)) != NULL) {
        if (strcmp(m->mnt_dir, dir) != 0) continue;
        if (!strcmp(m->mnt_type, "tmpfs") || !strcmp(m->mnt_type, "ramfs")) type = 6;
        else if (!strncmp(m->mnt_type, "nfs", 3) || !strcmp(m->mnt_type, "cifs") || !strcmp(m->mnt_type, "smb3")) type = 4;
        else if (!strcmp(m->mnt_type, "iso9660") || !strcmp(m->mnt_type, "udf")) type = 5;
        else if (!strncmp(m->mnt_fsname, "/dev/", 5) || !strcmp(m->mnt_type, "overlay")) type = 3;
        else type = 0;
    }
    if (f) endmntent(f);
    return type;
}

int GetVolumeInformationA(const char *root, char *volumeName, uint32_t volumeNameSize, uint32_t *serial,
                          uint32_t *maxComponentLength, uint32_t *flags, char *fsName, uint32_t fsNameSize)
{
    struct statvfs s;
    if (statvfs(unix_path(root), &s) != 0) return 0;
    if (volumeName && volumeNameSize) volumeName[0] = 0;
    if (fsName && fsNameSize) fsName[0] = 0;
    if (serial) *serial = (uint32_t)(s.f_fsid ^ (s.f_fsid >> 32));
    if (maxComponentLength) *maxComponentLength = (uint32_t)s.f_namemax;
    if (flags) *flags = 0;
    return 1;
}

int GetDiskFreeSpaceExA(const char *directory, int64_t *freeToCaller, int64_t *total, int64_t *totalFree)
{
    struct statvfs s;
    if (statvfs(unix_path(directory), &s) != 0) return 0;
    if (freeToCaller) *freeToCaller = (int64_t)s.f_bavail * s.f_frsize;
    if (total) *total = (int64_t)s.f_blocks * s.f_frsize;
    if (totalFree) *totalFree = (int64_t)s.f_bfree * s.f_frsize;
    return 1;
}

/* MEMORYSTATUSEX: byte counts in 64 bits. */
typedef struct {
    uint32_t dwLength, dwMemoryLoad;
    uint64_t ullTotalPhys, ullAvailPhys, ullTotalPageFile, ullAvailPageFile, ullTotalVirtual,
             ullAvailVirtual, ullAvailExtendedVirtual;
} MEMORYSTATUSEX;

int GlobalMemoryStatusEx(MEMORYSTATUSEX *m)
{
    struct sysinfo si;
    if (m == NULL || m->dwLength != sizeof *m || sysinfo(&si) != 0) return 0;
    unsigned long long unit = si.mem_unit ? si.mem_unit : 1;
    unsigned long long total = si.totalram * unit, avail = si.freeram * unit;
    m->dwMemoryLoad = total ? (uint32_t)(100 - avail * 100 / total) : 0;
    m->ullTotalPhys = total;
    m->ullAvailPhys = avail;
    m->ullTotalPageFile = total + si.totalswap * unit;
    m->ullAvailPageFile = avail + si.freeswap * unit;
    m->ullTotalVirtual = 0x7FFFFFFE0000ULL;
    m->ullAvailVirtual = 0x7FFFFFFE0000ULL;
    m->ullAvailExtendedVirtual = 0;
    return 1;
}

typedef struct {
    uint32_t dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber, dwPlatformId;
    char szCSDVersion[128];
} OSVERSIONINFOA;

int GetVersionExA(OSVERSIONINFOA *v)
{
    struct utsname u;
    unsigned major = 0, minor = 0, build = 0;
    if (uname(&u) != 0) return 0;
    sscanf(u.release, "%u.%u.%u", &major, &minor, &build);
    v->dwMajorVersion = major;
    v->dwMinorVersion = minor;
    v->dwBuildNumber = build;
    v->dwPlatformId = 2; /* VER_PLATFORM_WIN32_NT */
    v->szCSDVersion[0] = 0;
    return 1;
}

/* ---------- shlwapi ---------- */

int PathStripToRootA(char *path)
{
    if (path == NULL || *path == 0) return 0;
    if (path[0] && path[1] == ':') { path[(path[2] == '\\' || path[2] == '/') ? 3 : 2] = 0; return 1; }
    if (path[0] == '/' || path[0] == '\\') { path[1] = 0; return 1; }
    return 0;
}

/* No Internet Explorer here: the component is missing, so the call fails and fills nothing. */
int32_t DllGetVersion(void *info) { (void)info; return (int32_t)0x80004001; /* E_NOTIMPL */ }

/* ---------- iphlpapi ---------- */

typedef struct IP_ADDR_STRING {
    struct IP_ADDR_STRING *Next;
    char IpAddress[16];
    char IpMask[16];
    uint32_t Context;
} IP_ADDR_STRING;

typedef struct IP_ADAPTER_INFO {
    struct IP_ADAPTER_INFO *Next;
    uint32_t ComboIndex;
    char AdapterName[260];
    char Description[132];
    uint32_t AddressLength;
    uint8_t Address[8];
    uint32_t Index;
    uint32_t Type;
    uint32_t DhcpEnabled;
    IP_ADDR_STRING *CurrentIpAddress;
    IP_ADDR_STRING IpAddressList, GatewayList, DhcpServer;
    int32_t HaveWins;
    IP_ADDR_STRING PrimaryWinsServer, SecondaryWinsServer;
    int64_t LeaseObtained, LeaseExpires;
} IP_ADAPTER_INFO;

typedef struct {
    char HostName[132];
    char DomainName[132];
    IP_ADDR_STRING *CurrentDnsServer;
    IP_ADDR_STRING DnsServerList;
    uint32_t NodeType;
    char ScopeId[260];
    uint32_t EnableRouting, EnableProxy, EnableDns;
} FIXED_INFO;

uint32_t GetNetworkParams(FIXED_INFO *info, uint32_t *size)
{
    if (info == NULL || *size < sizeof(FIXED_INFO)) { *size = sizeof(FIXED_INFO); return ERROR_BUFFER_OVERFLOW; }
    memset(info, 0, sizeof *info);
    gethostname(info->HostName, sizeof info->HostName - 1);
    char *dot = strchr(info->HostName, '.');
    if (dot) { snprintf(info->DomainName, sizeof info->DomainName, "%s", dot + 1); *dot = 0; }
    info->NodeType = 1;
    return 0;
}

static void fill_addr(IP_ADDR_STRING *a, const char *ip, const char *mask)
{
    snprintf(a->IpAddress, sizeof a->IpAddress, "%s", ip);
    snprintf(a->IpMask, sizeof a->IpMask, "%s", mask);
}

/* One record per interface with a hardware address: non-loopback adapters with an IPv4 address
   first, then the other non-loopback ones, the loopback last. */
uint32_t GetAdaptersInfo(IP_ADAPTER_INFO *buffer, uint32_t *size)
{
    struct ifaddrs *list, *p, *q;
    IP_ADAPTER_INFO found[64];
    int count = 0;
    if (getifaddrs(&list) != 0) return ERROR_NO_DATA;
    for (int pass = 0; pass < 3; pass++) {
        for (p = list; p; p = p->ifa_next) {
            if (!p->ifa_addr || p->ifa_addr->sa_family != AF_PACKET || count == 64) continue;
            struct sockaddr_ll *ll = (struct sockaddr_ll *)p->ifa_addr;
            const char *ip = NULL, *mask = "0.0.0.0";
            char ipbuf[16], maskbuf[16];
            for (q = list; q && !ip; q = q->ifa_next)
                if (q->ifa_addr && q->ifa_addr->sa_family == AF_INET && !strcmp(q->ifa_name, p->ifa_name)) {
                    ip = inet_ntop(AF_INET, &((struct sockaddr_in *)q->ifa_addr)->sin_addr, ipbuf, sizeof ipbuf);
                    if (q->ifa_netmask)
                        mask = inet_ntop(AF_INET, &((struct sockaddr_in *)q->ifa_netmask)->sin_addr, maskbuf, sizeof maskbuf);
                }
            int loopback = (p->ifa_flags & IFF_LOOPBACK) != 0;
            if (pass != (loopback ? 2 : ip ? 0 : 1)) continue;
            IP_ADAPTER_INFO *a = &found[count++];
            memset(a, 0, sizeof *a);
            a->ComboIndex = a->Index = (uint32_t)ll->sll_ifindex;
            snprintf(a->AdapterName, sizeof a->AdapterName, "%s", p->ifa_name);
            snprintf(a->Description, sizeof a->Description, "%s", p->ifa_name);
            a->AddressLength = ll->sll_halen > 8 ? 8 : ll->sll_halen;
            memcpy(a->Address, ll->sll_addr, a->AddressLength);
            a->Type = loopback ? 24 : (ll->sll_hatype == ARPHRD_ETHER ? 6 : 1);
            fill_addr(&a->IpAddressList, ip ? ip : "0.0.0.0", mask);
            fill_addr(&a->GatewayList, "0.0.0.0", "0.0.0.0");
            fill_addr(&a->DhcpServer, "0.0.0.0", "0.0.0.0");
            fill_addr(&a->PrimaryWinsServer, "0.0.0.0", "0.0.0.0");
            fill_addr(&a->SecondaryWinsServer, "0.0.0.0", "0.0.0.0");
        }
    }
    freeifaddrs(list);
    if (count == 0) return ERROR_NO_DATA;
    uint32_t needed = (uint32_t)(count * sizeof(IP_ADAPTER_INFO));
    if (buffer == NULL || *size < needed) { *size = needed; return ERROR_BUFFER_OVERFLOW; }
    for (int i = 0; i < count; i++) {
        buffer[i] = found[i];
        buffer[i].Next = i + 1 < count ? &buffer[i + 1] : NULL;
    }
    return 0;
}

/* ---------- GetCPU.dll ---------- */

/* The value of the first /proc/cpuinfo line whose key is one of the given names. */
static void cpuinfo(char *out, const char *key1, const char *key2)
{
    char line[1024];
    FILE *f = fopen("/proc/cpuinfo", "r");
    strcpy(out, NOT_AVAILABLE);
    while (f && fgets(line, sizeof line, f)) {
        char *colon = strchr(line, ':');
        if (!colon) continue;
        char *end = colon;
        while (end > line && (end[-1] == ' ' || end[-1] == '\t')) end--;
        size_t klen = (size_t)(end - line);
        if ((strlen(key1) == klen && !strncmp(line, key1, klen)) || (key2 && strlen(key2) == klen && !strncmp(line, key2, klen))) {
            char *v = colon + 1;
            while (*v == ' ') v++;
            v[strcspn(v, "\n")] = 0;
            if (*v) strcpy(out, v);
            break;
        }
    }
    if (f) fclose(f);
}

int64_t GetCPU(char *vendor, char *family, char *model, char *stepping, char *type, char *brandString,
               char *brandId, char *processorName, char *speed, char *cache, char *serial, char *cpu)
{
    struct utsname u;
    cpuinfo(vendor, "vendor_id", "CPU implementer");
    cpuinfo(family, "cpu family", "CPU architecture");
    cpuinfo(model, "model", "CPU part");
    cpuinfo(stepping, "stepping", "CPU revision");
    strcpy(type, NOT_AVAILABLE);
    cpuinfo(brandString, "model name", NULL);
    strcpy(brandId, NOT_AVAILABLE);
    cpuinfo(processorName, "model name", NULL);
    cpuinfo(speed, "cpu MHz", NULL);
    if (strcmp(speed, NOT_AVAILABLE) != 0) {
        speed[strcspn(speed, ".")] = 0;
    } else {
        FILE *f = fopen("/sys/devices/system/cpu/cpu0/cpufreq/cpuinfo_max_freq", "r");
        long khz;
        if (f && fscanf(f, "%ld", &khz) == 1) sprintf(speed, "%ld", khz / 1000);
        if (f) fclose(f);
    }
    cpuinfo(cache, "cache size", NULL);
    cpuinfo(serial, "Serial", NULL);
    strcpy(cpu, uname(&u) == 0 ? u.machine : NOT_AVAILABLE);
    return 1;
}
