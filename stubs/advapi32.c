/* Stand-in for advapi32, Windows' CryptoAPI, which Linux lacks: only the six functions that
 * src/ModuleMD5_API.vb declares. MD5 is handed on to OpenSSL's EVP; no key containers are kept.
 * Build: gcc -shared -fPIC -o stubs/libadvapi32.so stubs/advapi32.c -lcrypto */
#include <stdlib.h>
#include <string.h>
#include <openssl/evp.h>

#define PROV_RSA_FULL 1
#define CRYPT_VERIFYCONTEXT 0xF0000000u
#define CALG_MD5 0x8003
#define HP_HASHVAL 2
#define HP_HASHSIZE 4

typedef struct {
    EVP_MD_CTX *ctx;
    unsigned char digest[EVP_MAX_MD_SIZE];
    unsigned int size;
    int finished;
} hash_t;

int CryptAcquireContextW(void **phProv, const unsigned short *pszContainer,
                         const unsigned short *pszProvider, int dwProvType, int dwFlags)
{
    (void)pszContainer; (void)pszProvider;
    if (dwProvType != PROV_RSA_FULL || (unsigned int)dwFlags != CRYPT_VERIFYCONTEXT)
        return 0;
    *phProv = malloc(1);
    return *phProv != NULL;
}

int CryptCreateHash(void *hProv, int Algid, void *hKey, int dwFlags, void **phHash)
{
    (void)hKey; (void)dwFlags;
    if (hProv == NULL || Algid != CALG_MD5)
        return 0;
    hash_t *h = calloc(1, sizeof *h);
    if (h == NULL)
        return 0;
    h->ctx = EVP_MD_CTX_new();
    if (h->ctx == NULL || !EVP_DigestInit_ex(h->ctx, EVP_md5(), NULL)) {
        EVP_MD_CTX_free(h->ctx);
        free(h);
        return 0;
    }
    h->size = (unsigned int)EVP_MD_get_size(EVP_md5());
    *phHash = h;
    return 1;
}

int CryptHashData(void *hHash, const unsigned char *pbData, int dwDataLen, int dwFlags)
{
    hash_t *h = hHash;
    (void)dwFlags;
    return h != NULL && !h->finished && dwDataLen >= 0
        && EVP_DigestUpdate(h->ctx, pbData, (size_t)dwDataLen);
}

int CryptGetHashParam(void *hHash, int dwParam, unsigned char *pbData, int *pdwDataLen, int dwFlags)
{
    hash_t *h = hHash;
    (void)dwFlags;
    if (h == NULL)
        return 0;
    if (dwParam == HP_HASHSIZE) {
        int size = (int)h->size;
        if (*pdwDataLen < (int)sizeof size)
            return 0;
        memcpy(pbData, &size, sizeof size);
        *pdwDataLen = sizeof size;
        return 1;
    }
    if (dwParam == HP_HASHVAL) {
        if (*pdwDataLen < (int)h->size)
            return 0;
        if (!h->finished) {
            if (!EVP_DigestFinal_ex(h->ctx, h->digest, &h->size))
                return 0;
            h->finished = 1;
        }
        memcpy(pbData, h->digest, h->size);
        *pdwDataLen = (int)h->size;
        return 1;
    }
    return 0;
}

int CryptDestroyHash(void *hHash)
{
    hash_t *h = hHash;
    if (h == NULL)
        return 0;
    EVP_MD_CTX_free(h->ctx);
    free(h);
    return 1;
}

int CryptReleaseContext(void *hProv, int dwFlags)
{
    (void)dwFlags;
    if (hProv == NULL)
        return 0;
    free(hProv);
    return 1;
}
