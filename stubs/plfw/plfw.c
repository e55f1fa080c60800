/*
 * Stand-in for the maker's native PLFW library (PLFWWin32.dll, x64\PLFWWin64.dll), which
 * cannot be had here: only the functions the project calls. Blowfish from OpenSSL's libcrypto
 * in CFB64 mode (zero IV) does the encryption, so the output is as long as the input, which
 * fits every caller's buffer. Mapped in with <dllmap> in Fendelor.dll.config and InstallTool.exe.config.
 */
#define OPENSSL_SUPPRESS_DEPRECATED
#include <openssl/blowfish.h>
#include <stdint.h>
#include <string.h>

int PLFWStartup(void) { return 1; }
void PLFWShutdown(void) { }

static void crypt(const unsigned char *in, unsigned char *out, long len,
                  const unsigned char *key, int keylen, int enc)
{
    BF_KEY schedule;
    unsigned char iv[8] = {0};
    int num = 0;
    BF_set_key(&schedule, keylen, key);
    BF_cfb64_encrypt(in, out, len, &schedule, iv, &num, enc);
}

/* The managed byte[] key comes with no length: the runtime passes a pointer to the array's
 * data, and on 64-bit Mono and .NET the array's length is the word just before it. */
static int managed_length(const unsigned char *array) { return (int)((const intptr_t *)array)[-1]; }

int encryptBuffer(unsigned char *buf, int len, const char *key)
{
    crypt(buf, buf, len, (const unsigned char *)key, (int)strlen(key), BF_ENCRYPT);
    return len;
}

int decryptBuffer(unsigned char *buf, int len, const char *key)
{
    crypt(buf, buf, len, (const unsigned char *)key, (int)strlen(key), BF_DECRYPT);
    return len;
}

unsigned int encryptBuf(const unsigned char *buf, unsigned char *ebuf, unsigned int len, const unsigned char *key)
{
    crypt(buf, ebuf, len, key, managed_length(key), BF_ENCRYPT);
    return len;
}

unsigned int decryptBuf(const unsigned char *buf, unsigned char *dbuf, unsigned int len, const unsigned char *key)
{
    crypt(buf, dbuf, len, key, managed_length(key), BF_DECRYPT);
    return len;
}
