/* Stands in for diCryptoSys.dll (the CryptoSys API library, not to be had here) with the two calls 006
 * daldelio makes, as its modGlobals declares them:
 *   CNV_BytesFromHexStr(abData, nDataLen, strHex): the bytes a hex string spells, two digits a byte
 *     (other characters skipped, an odd last digit ignored); with nDataLen 0 the count it would give.
 *   BLF_Hex(sOutput, sInput, sKey, bEncrypt): Blowfish decryption in ECB mode on data and key given in hex
 *     (the updater only decrypts: bEncrypt True is refused); the result, in upper-case hex, is written over
 *     sOutput (as long as sInput). Returns 0 when done, else an error code (the input is none or not whole
 *     8-byte blocks of hex, the key is not 1 to 56 bytes, or bEncrypt is True).
 * Real Blowfish (Schneier, 1993): the 16-round Feistel cipher, subkeys from pi's digits (pi_digits.c). */
#include <ctype.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define BAD_DATA_ERROR 1
#define BAD_KEY_LEN_ERROR 2
#define NOT_SUPPORTED_ERROR 3

extern const uint32_t blowfish_init_P[18];
extern const uint32_t blowfish_init_S[4][256];

typedef struct { uint32_t P[18]; uint32_t S[4][256]; } Blowfish;

static uint32_t F(const Blowfish *bf, uint32_t x)
{
    return ((bf->S[0][x >> 24] + bf->S[1][(x >> 16) & 0xFF]) ^ bf->S[2][(x >> 8) & 0xFF]) + bf->S[3][x & 0xFF];
}

static void encrypt_block(const Blowfish *bf, uint32_t *l, uint32_t *r)
{
    uint32_t L = *l, R = *r, t;
    for (int i = 0; i < 16; i++) { L ^= bf->P[i]; R ^= F(bf, L); t = L; L = R; R = t; }
    t = L; L = R; R = t;
    R ^= bf->P[16]; L ^= bf->P[17];
    *l = L; *r = R;
}

static void decrypt_block(const Blowfish *bf, uint32_t *l, uint32_t *r)
{
    uint32_t L = *l, R = *r, t;
    for (int i = 17; i > 1; i--) { L ^= bf->P[i]; R ^= F(bf, L); t = L; L = R; R = t; }
    t = L; L = R; R = t;
    R ^= bf->P[1]; L ^= bf->P[0];
    *l = L; *r = R;
}

static void key_schedule(Blowfish *bf, const uint8_t *key, int len)
{
    uint32_t l = 0, r = 0;
    int k = 0;
    memcpy(bf->P, blowfish_init_P, sizeof bf->P);
    memcpy(bf->S, blowfish_init_S, sizeof bf->S);
    for (int i = 0; i < 18; i++) {
        uint32_t d = 0;
        for (int j = 0; j < 4; j++) { d = (d << 8) | key[k]; k = (k + 1) % len; }
        bf->P[i] ^= d;
    }
    for (int i = 0; i < 18; i += 2) { encrypt_block(bf, &l, &r); bf->P[i] = l; bf->P[i + 1] = r; }
    for (int s = 0; s < 4; s++)
        for (int i = 0; i < 256; i += 2) { encrypt_block(bf, &l, &r); bf->S[s][i] = l; bf->S[s][i + 1] = r; }
}

static int hexval(char c) { return isdigit((unsigned char)c) ? c - '0' : isxdigit((unsigned char)c) ? (tolower((unsigned char)c) - 'a' + 10) : -1; }

/* Bytes of a hex string (non-hex characters skipped, an odd last digit ignored); out may be NULL to count */
static int from_hex(const char *hex, uint8_t *out, int max)
{
    int n = 0, hi = -1;
    for (; hex && *hex; hex++) {
        int v = hexval(*hex);
        if (v < 0) continue;
        if (hi < 0) { hi = v; continue; }
        if (out) { if (n >= max) break; out[n] = (uint8_t)(hi << 4 | v); }
        n++; hi = -1;
    }
    return n;
}

int CNV_BytesFromHexStr(uint8_t *abData, int nDataLen, const char *strHex)
{
    if (nDataLen <= 0) return from_hex(strHex, NULL, 0);
    return from_hex(strHex, abData, nDataLen);
}

int BLF_Hex(char *sOutput, const char *sInput, const char *sKey, int bEncrypt)
{
    static const char digits[] = "0123456789ABCDEF";
    size_t len = sInput ? strlen(sInput) : 0;
    uint8_t key[56];
    int keyLen = from_hex(sKey, NULL, 0);
    if (bEncrypt) return NOT_SUPPORTED_ERROR;
    if (keyLen < 1 || keyLen > 56) return BAD_KEY_LEN_ERROR;
    from_hex(sKey, key, sizeof key);
    if (len == 0 || len % 16 != 0) return BAD_DATA_ERROR;
    for (size_t i = 0; i < len; i++) if (hexval(sInput[i]) < 0) return BAD_DATA_ERROR;

    Blowfish *bf = malloc(sizeof *bf);
    key_schedule(bf, key, keyLen);
    for (size_t b = 0; b < len; b += 16) {
        uint32_t l = 0, r = 0;
        for (int i = 0; i < 8; i++) l = (l << 4) | hexval(sInput[b + i]);
        for (int i = 8; i < 16; i++) r = (r << 4) | hexval(sInput[b + i]);
        decrypt_block(bf, &l, &r);
        for (int i = 7; i >= 0; i--) { sOutput[b + i] = digits[l & 0xF]; l >>= 4; }
        for (int i = 15; i >= 8; i--) { sOutput[b + i] = digits[r & 0xF]; r >>= 4; }
    }
    free(bf);
    return 0;
}
