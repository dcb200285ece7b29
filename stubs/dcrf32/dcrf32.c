/*
 * Stand-in for the MR303U reader's vendor library (dcrf32.dll), built as libdcrf32.so.
 * The reader is a device this machine lacks. This file stands for one reader on USB with one
 * Mifare 1K card in its field, kept as a text file of 64 lines of 32 hex chars named by the
 * environment variable DCRF32_CARD (unset: no card). A path that doesn't exist yet becomes a new
 * card. A SAM in slots 12 and 13 and a contactless CPU card answer resets and GET CHALLENGE.
 * Only the functions the MR303U class declares are here.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef void *HANDLE;
#define OPEN ((HANDLE)1)

static int opened, authenticated = -1, sam;
static unsigned char card[64][16], keys[16][6];

static int bad(HANDLE icdev) { return !opened || icdev != OPEN; }

static void random_bytes(unsigned char *out, int n)
{
    static int seeded;
    if (!seeded) { srand((unsigned)time(NULL) ^ (unsigned)clock()); seeded = 1; }
    for (int i = 0; i < n; i++) out[i] = (unsigned char)rand();
}

static void to_hex(const unsigned char *in, int n, char *out)
{
    for (int i = 0; i < n; i++) sprintf(out + 2 * i, "%02X", in[i]);
    out[2 * n] = 0;
}

static int from_hex(const char *in, unsigned char *out, int n)
{
    for (int i = 0; i < n; i++) {
        unsigned v;
        if (sscanf(in + 2 * i, "%2x", &v) != 1) return -1;
        out[i] = (unsigned char)v;
    }
    return 0;
}

static int save(void)
{
    const char *path = getenv("DCRF32_CARD");
    FILE *f = path ? fopen(path, "w") : NULL;
    char line[33];
    if (!f) return -1;
    for (int b = 0; b < 64; b++) { to_hex(card[b], 16, line); fprintf(f, "%s\n", line); }
    return fclose(f);
}

static int load(void)
{
    const char *path = getenv("DCRF32_CARD");
    char line[80];
    FILE *f;
    if (!path) return -1;
    if (!(f = fopen(path, "r"))) {
        static const unsigned char trailer[16] = {0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0x07,
                                                  0x80, 0x69, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF};
        memset(card, 0, sizeof card);
        random_bytes(card[0], 4);
        card[0][4] = card[0][0] ^ card[0][1] ^ card[0][2] ^ card[0][3];
        for (int s = 0; s < 16; s++) memcpy(card[s * 4 + 3], trailer, 16);
        return save();
    }
    for (int b = 0; b < 64; b++)
        if (!fgets(line, sizeof line, f) || from_hex(line, card[b], 16)) { fclose(f); return -1; }
    fclose(f);
    return 0;
}

/* Access conditions C1C2C3 of the four blocks (b[i] = 0..7) into the trailer's bytes 6-8. */
static void access_bytes(const unsigned char b[4], unsigned char *t)
{
    unsigned c1 = 0, c2 = 0, c3 = 0;
    for (int i = 0; i < 4; i++) {
        c1 |= ((b[i] >> 2) & 1u) << i;
        c2 |= ((b[i] >> 1) & 1u) << i;
        c3 |= (b[i] & 1u) << i;
    }
    t[6] = (unsigned char)((~c2 & 0xF) << 4 | (~c1 & 0xF));
    t[7] = (unsigned char)(c1 << 4 | (~c3 & 0xF));
    t[8] = (unsigned char)(c3 << 4 | c2);
}

HANDLE dc_init(int16_t port, int32_t baud)
{
    (void)baud;
    if (port != 100) return (HANDLE)(intptr_t)-1;
    opened = 1;
    sam = 0;
    authenticated = -1;
    return OPEN;
}

int16_t dc_exit(HANDLE icdev)
{
    if (bad(icdev)) return -1;
    opened = 0;
    authenticated = -1;
    return 0;
}

int16_t dc_card(HANDLE icdev, unsigned char _Mode, uint32_t *_Snr)
{
    (void)_Mode;
    if (bad(icdev) || load()) return 1;
    authenticated = -1;
    *_Snr = (uint32_t)card[0][0] | (uint32_t)card[0][1] << 8 | (uint32_t)card[0][2] << 16 | (uint32_t)card[0][3] << 24;
    return 0;
}

int16_t dc_halt(HANDLE icdev)
{
    if (bad(icdev)) return -1;
    authenticated = -1;
    return 0;
}

int16_t dc_beep(HANDLE icdev, unsigned short _Msec)
{
    (void)_Msec;
    return bad(icdev) ? -1 : 0;
}

int16_t dc_load_key(HANDLE icdev, unsigned char _Mode, unsigned char _SecNr, unsigned char *_NKey)
{
    (void)_Mode;
    if (bad(icdev) || _SecNr > 15) return -1;
    memcpy(keys[_SecNr], _NKey, 6);
    return 0;
}

int16_t dc_authentication(HANDLE icdev, unsigned char _Mode, unsigned char _SecNr)
{
    (void)_Mode;
    authenticated = -1;
    if (bad(icdev) || _SecNr > 15 || memcmp(keys[_SecNr], card[_SecNr * 4 + 3], 6)) return 1;
    authenticated = _SecNr;
    return 0;
}

int16_t dc_read_hex(HANDLE icdev, unsigned char _Adr, char *_Data)
{
    unsigned char block[16];
    if (bad(icdev) || _Adr > 63 || _Adr / 4 != authenticated) return 1;
    memcpy(block, card[_Adr], 16);
    if (_Adr % 4 == 3) memset(block, 0, 6);
    to_hex(block, 16, _Data);
    return 0;
}

int16_t dc_write_hex(HANDLE icdev, unsigned char _Adr, char *_Data)
{
    unsigned char block[16];
    if (bad(icdev) || _Adr == 0 || _Adr > 63 || _Adr / 4 != authenticated) return 1;
    if (strlen(_Data) < 32 || from_hex(_Data, block, 16)) return 1;
    memcpy(card[_Adr], block, 16);
    return save() ? 1 : 0;
}

int16_t dc_changeb3(HANDLE icdev, unsigned char _SecNr, unsigned char *_KeyA, unsigned char _B0,
                    unsigned char _B1, unsigned char _B2, unsigned char _B3, unsigned char _Bk,
                    unsigned char *_KeyB)
{
    unsigned char *t, conditions[4] = {_B0, _B1, _B2, _B3};
    (void)_Bk;
    if (bad(icdev) || _SecNr > 15 || _SecNr != authenticated) return 1;
    t = card[_SecNr * 4 + 3];
    memcpy(t, _KeyA, 6);
    access_bytes(conditions, t);
    memcpy(t + 10, _KeyB, 6);
    return save() ? 1 : 0;
}

/* A reset answer and APDUs, shared by the SAM and the contactless CPU card. */
static int16_t answer_reset(HANDLE icdev, const char *atr, unsigned char *rlen, char *databuffer)
{
    if (bad(icdev)) return 1;
    strcpy(databuffer, atr);
    *rlen = (unsigned char)(strlen(atr) / 2);
    return 0;
}

static int16_t answer_apdu(HANDLE icdev, unsigned char slen, const char *sendbuffer,
                           unsigned char *rlen, char *databuffer)
{
    unsigned char apdu[256], reply[258];
    int n = 0;
    if (bad(icdev) || slen < 4 || strlen(sendbuffer) < 2u * slen || from_hex(sendbuffer, apdu, slen)) return 1;
    if (slen == 5 && apdu[0] == 0x00 && apdu[1] == 0x84 && apdu[2] == 0 && apdu[3] == 0) {
        n = apdu[4];
        random_bytes(reply, n);
        reply[n++] = 0x90;
        reply[n++] = 0x00;
    } else {
        reply[n++] = 0x6D;
        reply[n++] = 0x00;
    }
    to_hex(reply, n, databuffer);
    *rlen = (unsigned char)n;
    return 0;
}

int16_t dc_setcpu(HANDLE icdev, unsigned char _Byte)
{
    if (bad(icdev) || (_Byte != 12 && _Byte != 13)) return 1;
    sam = _Byte;
    return 0;
}

int16_t dc_cpureset_hex(HANDLE icdev, unsigned char *rlen, char *databuffer)
{
    return sam ? answer_reset(icdev, "3B6900002494010301000100", rlen, databuffer) : 1;
}

int16_t dc_cpuapdu_hex(HANDLE icdev, unsigned char slen, char *sendbuffer, unsigned char *rlen, char *databuffer)
{
    return sam ? answer_apdu(icdev, slen, sendbuffer, rlen, databuffer) : 1;
}

int16_t dc_config_card(HANDLE icdev, unsigned char cardtype)
{
    return bad(icdev) || (cardtype != 'A' && cardtype != 'B');
}

int16_t dc_reset(HANDLE icdev, unsigned short _Msec)
{
    (void)_Msec;
    if (bad(icdev)) return 1;
    authenticated = -1;
    return 0;
}

int16_t dc_pro_resethex(HANDLE icdev, unsigned char *rlen, char *receive_data)
{
    return answer_reset(icdev, "0575778002", rlen, receive_data);
}

int16_t dc_pro_commandhex(HANDLE icdev, unsigned char slen, char *sendbuffer, unsigned char *rlen,
                          char *databuffer, unsigned char timeout)
{
    (void)timeout;
    return answer_apdu(icdev, slen, sendbuffer, rlen, databuffer);
}
