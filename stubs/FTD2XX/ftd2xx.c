/*
 * Stand-in for FTDI's D2XX driver library (FTD2XX.dll), built as libFTD2XX.so, which Mono loads
 * for the program's "FTD2XX.dll" declarations. It has no USB device: it forwards the byte stream of
 * each opened device over a TCP connection to the O400 device stand-in on 127.0.0.1, port
 * O400_DEVICE_PORT (4400 when unset). There is one device while the stand-in accepts connections.
 * Only the calls the program makes are here; handles are 32-bit, as the program declares them.
 */
#include <arpa/inet.h>
#include <errno.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

typedef uint32_t DWORD;
typedef int FT_STATUS;

enum { FT_OK = 0, FT_DEVICE_NOT_OPENED = 3, FT_IO_ERROR = 4 };

#define MAX_OPEN 64

struct device {
    DWORD handle;   /* 0 when the slot is free */
    int fd;
    DWORD read_timeout_ms;  /* 0 waits until all bytes came */
};

static struct device devices[MAX_OPEN];
static DWORD next_handle = 1;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int connect_device(void)
{
    const char *port = getenv("O400_DEVICE_PORT");
    struct sockaddr_in addr;
    int fd = socket(AF_INET, SOCK_STREAM, 0);
    int one = 1;
    if (fd < 0)
        return -1;
    memset(&addr, 0, sizeof addr);
    addr.sin_family = AF_INET;
    addr.sin_port = htons(port ? (uint16_t)atoi(port) : 4400);
    addr.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    if (connect(fd, (struct sockaddr *)&addr, sizeof addr) != 0) {
        close(fd);
        return -1;
    }
    setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
    return fd;
}

/* The open device of this handle, or NULL. */
static struct device *find(DWORD handle)
{
    struct device *found = NULL;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_OPEN; i++)
        if (handle != 0 && devices[i].handle == handle)
            found = &devices[i];
    pthread_mutex_unlock(&lock);
    return found;
}

FT_STATUS FT_CreateDeviceInfoList(DWORD *count)
{
    int fd = connect_device();
    *count = fd >= 0 ? 1 : 0;
    if (fd >= 0)
        close(fd);
    return FT_OK;
}

FT_STATUS FT_GetDeviceInfoDetail(DWORD index, DWORD *flags, DWORD *type, DWORD *id, DWORD *location,
                                 char *serial, char *description, DWORD *handle)
{
    (void)index;
    *flags = 0;
    *type = 5;
    *id = 0x04036001;
    *location = 0;
    strcpy(serial, "O400SIM1");
    strcpy(description, "PLUSOBD O400 stand-in");
    *handle = 0;
    return FT_OK;
}

/* Opens the one device, whatever the serial number or description (which may lack its zero). */
FT_STATUS FT_OpenEx(void *arg, DWORD flags, DWORD *handle)
{
    (void)arg;
    (void)flags;
    int fd = connect_device();
    if (fd < 0)
        return FT_DEVICE_NOT_OPENED;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_OPEN; i++) {
        if (devices[i].handle == 0) {
            devices[i].handle = next_handle++;
            devices[i].fd = fd;
            devices[i].read_timeout_ms = 0;
            *handle = devices[i].handle;
            pthread_mutex_unlock(&lock);
            return FT_OK;
        }
    }
    pthread_mutex_unlock(&lock);
    close(fd);
    return FT_IO_ERROR;
}

FT_STATUS FT_Close(DWORD handle)
{
    struct device *dev = find(handle);
    if (dev == NULL)
        return FT_DEVICE_NOT_OPENED;
    pthread_mutex_lock(&lock);
    close(dev->fd);
    dev->handle = 0;
    pthread_mutex_unlock(&lock);
    return FT_OK;
}

FT_STATUS FT_Write(DWORD handle, const void *buffer, DWORD length, DWORD *written)
{
    struct device *dev = find(handle);
    DWORD sent = 0;
    if (dev == NULL)
        return FT_DEVICE_NOT_OPENED;
    while (sent < length) {
        ssize_t n = send(dev->fd, (const char *)buffer + sent, length - sent, MSG_NOSIGNAL);
        if (n <= 0) {
            *written = sent;
            return FT_IO_ERROR;
        }
        sent += (DWORD)n;
    }
    *written = sent;
    return FT_OK;
}

static long long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000LL + ts.tv_nsec / 1000000;
}

/* Waits until all bytes came or the read timeout passed, and returns FT_OK with what came. */
FT_STATUS FT_Read(DWORD handle, void *buffer, DWORD length, DWORD *received)
{
    struct device *dev = find(handle);
    long long deadline;
    DWORD got = 0;
    if (dev == NULL)
        return FT_DEVICE_NOT_OPENED;
    deadline = now_ms() + dev->read_timeout_ms;
    while (got < length) {
        struct pollfd pfd = { dev->fd, POLLIN, 0 };
        int wait = -1;
        if (dev->read_timeout_ms != 0) {
            long long left = deadline - now_ms();
            if (left <= 0)
                break;
            wait = (int)left;
        }
        if (poll(&pfd, 1, wait) == 0)
            break;
        ssize_t n = recv(dev->fd, (char *)buffer + got, length - got, 0);
        if (n <= 0) {
            if (n < 0 && errno == EINTR)
                continue;
            *received = got;
            return got > 0 ? FT_OK : FT_IO_ERROR;
        }
        got += (DWORD)n;
    }
    *received = got;
    return FT_OK;
}

FT_STATUS FT_GetQueueStatus(DWORD handle, DWORD *waiting)
{
    struct device *dev = find(handle);
    int n = 0;
    if (dev == NULL)
        return FT_DEVICE_NOT_OPENED;
    if (ioctl(dev->fd, FIONREAD, &n) != 0)
        return FT_IO_ERROR;
    *waiting = (DWORD)n;
    return FT_OK;
}

FT_STATUS FT_GetStatus(DWORD handle, DWORD *waiting, DWORD *to_send, DWORD *events)
{
    *to_send = 0;
    *events = 0;
    return FT_GetQueueStatus(handle, waiting);
}

FT_STATUS FT_SetTimeouts(DWORD handle, DWORD read_timeout_ms, DWORD write_timeout_ms)
{
    struct device *dev = find(handle);
    (void)write_timeout_ms;
    if (dev == NULL)
        return FT_DEVICE_NOT_OPENED;
    dev->read_timeout_ms = read_timeout_ms;
    return FT_OK;
}

/* Line and mode settings have no meaning over TCP; an open device accepts them. */
static FT_STATUS accept_setting(DWORD handle)
{
    return find(handle) != NULL ? FT_OK : FT_DEVICE_NOT_OPENED;
}

FT_STATUS FT_SetBaudRate(DWORD handle, DWORD baud) { (void)baud; return accept_setting(handle); }
FT_STATUS FT_SetDataCharacteristics(DWORD handle, unsigned char bits, unsigned char stop, unsigned char parity)
{
    (void)bits; (void)stop; (void)parity;
    return accept_setting(handle);
}
FT_STATUS FT_SetBitMode(DWORD handle, unsigned char mask, unsigned char mode) { (void)mask; (void)mode; return accept_setting(handle); }
FT_STATUS FT_ResetDevice(DWORD handle) { return accept_setting(handle); }
FT_STATUS FT_Purge(DWORD handle, DWORD mask) { (void)mask; return accept_setting(handle); }
