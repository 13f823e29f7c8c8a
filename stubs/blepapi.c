/* Stand-in for the BLEP API library (blepapi.dll) and the BLE device behind it.
 *
 * The real library drives a BLE dongle that bridges to a remote board; neither
 * exists here. This file holds only the functions that src/BlepTest.vb calls,
 * and simulates the devices in range, each with a 64 KiB EEPROM that answers
 * the PPS messages and a few AT commands.
 *
 * The devices come from the environment variable BLEP_DEVICES, a list of
 * address=name entries separated by ';' (for example
 * "0A1B2C3D4E5F=Rover;0A1B2C3D4E60=Arm"). Unset or empty means no device.
 *
 * Build: gcc -shared -fPIC -o stubs/blepapi.dll.so stubs/blepapi.c
 */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum {
    BLEP_OK = 0, BLEP_FATAL, BLEP_ASSERT, BLEP_OS, BLEP_LIBRARY, BLEP_BLE,
    BLEP_PARAM, BLEP_MEMALLOC, BLEP_OBJECTBAD,
    BLEP_PENDING = 0x1000, BLEP_NOXACT, BLEP_BUSY
};
enum { FRAME_CMDSESS, FRAME_CMDAPP, FRAME_DATA, FRAME_RESP };
enum { DIREC_TX, DIREC_RX };
enum { SCOPE_NOP, SCOPE_MASTER, SCOPE_SLAVE, SCOPE_DUAL };
enum { PPS_ACK = 0x5A, PPS_NACK = 0xA5 };

#define MAX_DEVICES 32
#define EEPROM_SIZE 0x10000

typedef void (*BLEPFrameCallback)(void *sess, int32_t errcode, int32_t frametype,
                                  const void *content, uint32_t contentsize);

typedef struct {
    uint32_t devcount;
    void *devices;
} BLEPDeviceRoster;

typedef struct {
    char addr[16];              /* at most 15 characters, zero-terminated */
    char *name;
    unsigned char *eeprom;
} Device;

typedef struct {
    Device *dev;
} Connection;

/* A session holds at most one transaction: a reply that the device owes. */
typedef struct {
    Device *dev;
    int xact;                   /* a reply is owed */
    int delay;                  /* polls before the reply is there */
    BLEPFrameCallback handler;  /* who gets the reply once it is there */
    uint32_t rxlen;
    unsigned char rx[320];      /* the reply, followed by a zero byte */
} Session;

static Device devices[MAX_DEVICES];
static void *handles[MAX_DEVICES];
static uint32_t devcount;
static int scanned;

const char *BLEP_LibGetVersion(void)
{
    static const char version[16] = "1.0-sim";
    return version;
}

int32_t BLEPOS_GetError(void)
{
    return errno;
}

/* The runtime frees a returned string, so this is a malloc'd copy. */
char *BLEPOS_GetErrorText(int32_t errcode)
{
    return strdup(strerror(errcode == -1 ? errno : errcode));
}

int32_t BLEP_Scan(BLEPDeviceRoster *roster)
{
    if (!roster) return BLEP_PARAM;
    if (!scanned) {
        const char *env = getenv("BLEP_DEVICES");
        char *list = strdup(env ? env : ""), *save = NULL, *entry;
        if (!list) return BLEP_MEMALLOC;
        for (entry = strtok_r(list, ";", &save); entry && devcount < MAX_DEVICES;
             entry = strtok_r(NULL, ";", &save)) {
            Device *dev = &devices[devcount];
            char *eq = strchr(entry, '=');
            if (eq) *eq = '\0';
            snprintf(dev->addr, sizeof dev->addr, "%s", entry);
            dev->name = strdup(eq ? eq + 1 : "");
            dev->eeprom = malloc(EEPROM_SIZE);
            if (!dev->name || !dev->eeprom) { free(list); return BLEP_MEMALLOC; }
            memset(dev->eeprom, 0xFF, EEPROM_SIZE);
            handles[devcount++] = dev;
        }
        free(list);
        scanned = 1;
    }
    roster->devcount = devcount;
    roster->devices = handles;
    return BLEP_OK;
}

void *BLEP_GetDevice(uint32_t device_index)
{
    return device_index < devcount ? handles[device_index] : NULL;
}

const char *BLEP_DeviceGetPeerAddr(void *deviceid)
{
    return deviceid ? ((Device *)deviceid)->addr : NULL;
}

int32_t BLEP_Connect(void **connid, void *sessid, void *deviceid,
                     uint32_t timeout_tx, uint32_t timeout_rx)
{
    Connection *conn;
    (void)sessid; (void)timeout_tx; (void)timeout_rx;
    if (!connid || !deviceid) return BLEP_PARAM;
    if (!(conn = calloc(1, sizeof *conn))) return BLEP_MEMALLOC;
    conn->dev = deviceid;
    *connid = conn;
    return BLEP_OK;
}

int32_t BLEP_SessOpen(void **sessid, void *connid)
{
    Session *sess;
    if (!sessid || !connid) return BLEP_PARAM;
    if (!(sess = calloc(1, sizeof *sess))) return BLEP_MEMALLOC;
    sess->dev = ((Connection *)connid)->dev;
    *sessid = sess;
    return BLEP_OK;
}

int32_t BLEP_SessClose(void *sessid)
{
    if (!sessid) return BLEP_PARAM;
    free(sessid);
    return BLEP_OK;
}

/* The device's reply becomes the session's transaction. */
static void owe(Session *sess, int delay, BLEPFrameCallback handler)
{
    sess->xact = 1;
    sess->delay = delay;
    sess->handler = handler;
    sess->rx[sess->rxlen] = 0;
}

/* Ends the transaction by handing the reply to its handler. */
static void deliver(Session *sess)
{
    BLEPFrameCallback handler = sess->handler;
    sess->handler = NULL;
    sess->xact = 0;
    handler(sess, BLEP_OK, FRAME_RESP, sess->rx, sess->rxlen);
}

/* The device's answer to one PPS message: byte 0 the tag, address little-endian
 * in bytes 1..2, data from byte 3, a write's 16-bit byte sum after its data. */
static void pps_answer(Session *sess, const unsigned char *cmd, uint32_t size)
{
    unsigned char *out = sess->rx;
    uint32_t addr = size >= 3 ? cmd[1] | cmd[2] << 8 : 0, len, idx, sum = 0;
    out[0] = PPS_NACK;
    sess->rxlen = 1;
    switch (size ? cmd[0] : 0) {
    case 0x91:
        out[0] = PPS_ACK;
        break;
    case 0xB5: case 0xB9:
        len = cmd[0] == 0xB5 ? 128 : 256;
        if (size != 3 + len + 2 || addr + len > EEPROM_SIZE) break;
        for (idx = 0; idx < len; idx++) sum += cmd[3 + idx];
        if ((sum & 0xFFFF) != (uint32_t)(cmd[3 + len] | cmd[4 + len] << 8)) break;
        memcpy(sess->dev->eeprom + addr, cmd + 3, len);
        out[0] = PPS_ACK;
        break;
    case 0xB4: case 0xB8:
        len = cmd[0] == 0xB4 ? 128 : 256;
        if (size != 3 || addr + len > EEPROM_SIZE) break;
        memcpy(out + 1, sess->dev->eeprom + addr, len);
        out[0] = PPS_ACK;
        sess->rxlen = 1 + len;
        break;
    }
}

int32_t BLEP_SendCmd(void *sessid, const unsigned char *cmd, uint32_t cmdsize,
                     BLEPFrameCallback framehandler)
{
    Session *sess = sessid;
    if (!sess || (!cmd && cmdsize)) return BLEP_PARAM;
    if (sess->xact) return BLEP_BUSY;
    pps_answer(sess, cmd, cmdsize);
    owe(sess, 0, NULL);
    /* The reply waits for BLEP_GetFrame; the handler hears of the transmission. */
    if (framehandler) framehandler(sess, BLEP_OK, FRAME_CMDAPP, cmd, cmdsize);
    return sess->xact ? BLEP_PENDING : BLEP_OK;
}

/* Master scope is the local module and answers inside the call; Slave scope is
 * the remote board, whose reply is there one poll after the call. */
int32_t BLEP_ExecATCmd(void *sessid, const char *cmd, int32_t scope,
                       BLEPFrameCallback framehandler)
{
    Session *sess = sessid;
    char pair[32], *reply;
    if (!sess || !cmd || (scope != SCOPE_MASTER && scope != SCOPE_SLAVE)) return BLEP_PARAM;
    if (sess->xact) return BLEP_BUSY;
    reply = (char *)sess->rx;
    snprintf(pair, sizeof pair, "AT_PAIR,%s\r", sess->dev->addr);
    if (scope == SCOPE_MASTER && strcmp(cmd, "ATSN?\r") == 0)
        snprintf(reply, sizeof sess->rx, "OK,%.240s\r", sess->dev->name);
    else if (scope == SCOPE_SLAVE && strcmp(cmd, pair) == 0)
        strcpy(reply, "OK\r");
    else
        strcpy(reply, "ERROR\r");
    sess->rxlen = strlen(reply);
    owe(sess, scope == SCOPE_SLAVE, framehandler);
    if (scope == SCOPE_SLAVE) return BLEP_PENDING;
    if (framehandler) deliver(sess);
    return sess->xact ? BLEP_PENDING : BLEP_OK;
}

/* A reply owed with a handler goes to it here, once it is there. */
intptr_t BLEP_SessXactActive(void *sessid)
{
    Session *sess = sessid;
    if (!sess) return BLEP_PARAM;
    if (!sess->xact) return BLEP_NOXACT;
    if (sess->delay) sess->delay--;
    else if (sess->handler) deliver(sess);
    return sess->xact ? BLEP_PENDING : BLEP_NOXACT;
}

/* With a handler the reply goes to it; without one it is written to the
 * out-parameters, which are left alone when there is no transaction. */
int32_t BLEP_GetFrame(void *sessid, int32_t xferdirec, int32_t *frametype,
                      void **buffer, uint32_t *buffsize, BLEPFrameCallback framehandler)
{
    Session *sess = sessid;
    if (!sess || xferdirec != DIREC_RX) return BLEP_PARAM;
    if (!sess->xact) return BLEP_NOXACT;
    if (framehandler) {
        sess->handler = framehandler;
        if (sess->delay) return BLEP_PENDING;
        deliver(sess);
        return BLEP_OK;
    }
    if (sess->delay) {
        sess->delay--;
        return BLEP_PENDING;
    }
    if (frametype) *frametype = FRAME_RESP;
    if (buffer) *buffer = sess->rx;
    if (buffsize) *buffsize = sess->rxlen;
    sess->xact = 0;
    return BLEP_OK;
}
