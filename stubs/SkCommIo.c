/* Stand-in for the device maker's native library SkCommIo and the USB device behind it; not the
   maker's code. One device: every command it is sent gets two replies, an ACK (06 00), then a
   response of a five-byte header ('R' and the command's length as four decimal digits) and the
   command's own bytes. An empty command gets a NAK (15 01) and no response. */
#include <stdio.h>
#include <string.h>

#define SKIO_STS_HANDLE_ERR 0x20210003
#define SKIO_STS_WAIT_TIMEOUT 0x2021000F
#define DEVICE_HANDLE 1
#define MAX_REPLY 4160

static int opened;
static unsigned char replies[2][MAX_REPLY];
static int lengths[2], waiting, next;

int SkCommIo_OpenDevice(int *hDevice, int *targetDriver)
{
    opened = 1;
    *hDevice = DEVICE_HANDLE;
    return 0;
}

int SkCommIo_CloseDevice(int h)
{
    if (!opened || h != DEVICE_HANDLE) return SKIO_STS_HANDLE_ERR;
    opened = waiting = 0;
    return 0;
}

int SkCommIo_SendData(int h, unsigned char *buf, int *len, int timeout)
{
    int n = *len < MAX_REPLY - 5 ? *len : MAX_REPLY - 5;
    if (!opened || h != DEVICE_HANDLE) return SKIO_STS_HANDLE_ERR;
    next = 0;
    waiting = n > 0 ? 2 : 1;
    replies[0][0] = n > 0 ? 0x06 : 0x15;
    replies[0][1] = n > 0 ? 0x00 : 0x01;
    lengths[0] = 2;
    snprintf((char *)replies[1], 6, "R%04d", n);
    memcpy(replies[1] + 5, buf, n);
    lengths[1] = n + 5;
    return 0;
}

int SkCommIo_RecvData(int h, unsigned char *buf, int *len, int timeout)
{
    if (!opened || h != DEVICE_HANDLE) return SKIO_STS_HANDLE_ERR;
    if (next >= waiting) {
        *len = 0;
        return SKIO_STS_WAIT_TIMEOUT;
    }
    if (*len > lengths[next]) *len = lengths[next];
    memcpy(buf, replies[next++], *len);
    return 0;
}
