/* Stand-in for the Windows CryptoAPI calls (advapi32.dll) that the activation library makes:
 * MD5 and SHA-1 hashes through OpenSSL, an RC4 key derived from a hash, encrypt and decrypt.
 * Mono hands a Declare'd String buffer over as UTF-8 and reads back exactly as many bytes as the
 * string had characters, strictly as UTF-8, so only 7-bit text survives the way back. Hence the
 * hash value comes back with each digest byte folded to 7 bits, and encryption works on 7-bit
 * text: each character 1-127 is shifted by the RC4 key stream modulo 127, so the cipher text is
 * again 7-bit text of the same length; any other buffer fails, as the API fails on bad input. */
#include <string.h>
#include <openssl/evp.h>

#define SLOTS 256
static EVP_MD_CTX *hashes[SLOTS];
static unsigned char digests[SLOTS][EVP_MAX_MD_SIZE];
static unsigned int digest_len[SLOTS];
static unsigned char keys[SLOTS][16];
static int key_used[SLOTS];

static int free_slot(void **table, int *used) {
    for (int i = 1; i < SLOTS; i++)
        if (table ? table[i] == NULL : !used[i]) return i;
    return 0;
}

static int finish(int h) {
    if (h <= 0 || h >= SLOTS) return 0;
    if (hashes[h] != NULL && digest_len[h] == 0)
        EVP_DigestFinal_ex(hashes[h], digests[h], &digest_len[h]);
    return digest_len[h] > 0;
}

int CryptAcquireContextA(int *phProv, const char *container, const char *provider, int type, int flags) {
    *phProv = 1;
    return 1;
}

int CryptReleaseContext(int hProv, int flags) { return 1; }

int CryptCreateHash(int hProv, int algid, int hKey, int flags, int *phHash) {
    const EVP_MD *md = algid == 0x8003 ? EVP_md5() : algid == 0x8004 ? EVP_sha1() : NULL;
    int h = free_slot((void **)hashes, NULL);
    if (md == NULL || h == 0) return 0;
    hashes[h] = EVP_MD_CTX_new();
    digest_len[h] = 0;
    EVP_DigestInit_ex(hashes[h], md, NULL);
    *phHash = h;
    return 1;
}

int CryptHashData(int hHash, const char *data, int len, int flags) {
    if (hHash <= 0 || hHash >= SLOTS || hashes[hHash] == NULL || digest_len[hHash] != 0) return 0;
    return EVP_DigestUpdate(hashes[hHash], data, strlen(data));
}

int CryptGetHashParam(int hHash, int param, char *data, int *len, int flags) {
    if (param != 2 || !finish(hHash)) return 0;
    if (*len < (int)digest_len[hHash]) {
        *len = digest_len[hHash];
        return 0;
    }
    for (unsigned int i = 0; i < digest_len[hHash]; i++) data[i] = digests[hHash][i] & 0x7F;
    *len = digest_len[hHash];
    return 1;
}

int CryptDestroyHash(int hHash) {
    if (hHash <= 0 || hHash >= SLOTS || hashes[hHash] == NULL) return 0;
    EVP_MD_CTX_free(hashes[hHash]);
    hashes[hHash] = NULL;
    return 1;
}

int CryptDeriveKey(int hProv, int algid, int hHash, int flags, int *phKey) {
    int k = free_slot(NULL, key_used);
    if (algid != 0x6801 || k == 0 || !finish(hHash)) return 0;
    memset(keys[k], 0, 16);
    memcpy(keys[k], digests[hHash], digest_len[hHash] < 16 ? digest_len[hHash] : 16);
    key_used[k] = 1;
    *phKey = k;
    return 1;
}

int CryptDestroyKey(int hKey) {
    if (hKey <= 0 || hKey >= SLOTS || !key_used[hKey]) return 0;
    key_used[hKey] = 0;
    return 1;
}

/* RC4: the key schedule, then one key stream byte per character. */
static int shift_text(int hKey, char *data, int len, int direction) {
    unsigned char s[256], t;
    if (hKey <= 0 || hKey >= SLOTS || !key_used[hKey] || (int)strlen(data) < len) return 0;
    for (int i = 0; i < len; i++)
        if ((unsigned char)data[i] > 127) return 0;
    for (int i = 0; i < 256; i++) s[i] = (unsigned char)i;
    for (int i = 0, j = 0; i < 256; i++) {
        j = (j + s[i] + keys[hKey][i % 16]) & 255;
        t = s[i]; s[i] = s[j]; s[j] = t;
    }
    for (int n = 0, i = 0, j = 0; n < len; n++) {
        i = (i + 1) & 255;
        j = (j + s[i]) & 255;
        t = s[i]; s[i] = s[j]; s[j] = t;
        int k = s[(s[i] + s[j]) & 255] % 127;
        data[n] = (char)(((unsigned char)data[n] - 1 + direction * k + 127) % 127 + 1);
    }
    return 1;
}

int CryptEncrypt(int hKey, int hHash, int final, int flags, char *data, int *len, int buflen) {
    return shift_text(hKey, data, *len, 1);
}

int CryptDecrypt(int hKey, int hHash, int final, int flags, char *data, int *len) {
    return shift_text(hKey, data, *len, -1);
}
