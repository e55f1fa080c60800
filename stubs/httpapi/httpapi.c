/*
 * Stand-in for Windows' http.sys configuration API (httpapi.dll), which cannot be had here:
 * only the SSL certificate binding calls that Fendelor.Net.HttpApi makes. Bindings are kept
 * as lines "ip:port hash-hex store-name" in the file that HTTPSYS_SSL_BINDINGS names
 * (default /var/lib/iis/sslbindings.txt); the Microsoft.Web.Administration stand-in's
 * AddSslCertificate writes the same file. Mapped in with <dllmap> in Fendelor.IIS.dll.config.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_ALREADY_EXISTS 183
#define SSL_CERT_INFO 1

typedef struct { uint16_t major, minor; } HTTPAPI_VERSION;
#pragma pack(push, 1)
typedef struct { int16_t family; uint8_t port[2]; uint8_t addr[8]; uint8_t zero[4]; } SOCKADDR;
#pragma pack(pop)
typedef struct { SOCKADDR *pIpPort; } SSL_KEY;
typedef struct {
    uint32_t SslHashLength; uint8_t *pSslHash; uint8_t AppId[16]; uint16_t *pSslCertStoreName;
    uint32_t DefaultCertCheckMode; int32_t DefaultRevocationFreshnessTime; int32_t DefaultRevocationUrlRetrievalTimeout;
    uint16_t *pDefaultSslCtlIdentifier; uint16_t *pDefaultSslCtlStoreName; uint32_t DefaultFlags;
} SSL_PARAM;
typedef struct { SSL_KEY KeyDesc; SSL_PARAM ParamDesc; } SSL_SET;
typedef struct { int32_t QueryDesc; SSL_KEY KeyDesc; uint32_t dwToken; } SSL_QUERY;

#define MAX_BINDINGS 256
typedef struct { char key[64]; char hash[129]; char store[64]; } BINDING;

static const char *store_path(void)
{
    const char *path = getenv("HTTPSYS_SSL_BINDINGS");
    return path && *path ? path : "/var/lib/iis/sslbindings.txt";
}

static int load(BINDING *list)
{
    int n = 0;
    FILE *f = fopen(store_path(), "r");
    if (!f) return 0;
    while (n < MAX_BINDINGS && fscanf(f, "%63s %128s %63s", list[n].key, list[n].hash, list[n].store) == 3) n++;
    fclose(f);
    return n;
}

static int save(BINDING *list, int n)
{
    FILE *f = fopen(store_path(), "w");
    if (!f) return 0;
    for (int i = 0; i < n; i++) fprintf(f, "%s %s %s\n", list[i].key, list[i].hash, list[i].store);
    fclose(f);
    return 1;
}

static void key_of(const SOCKADDR *s, char *key)
{
    sprintf(key, "%u.%u.%u.%u:%u", s->addr[0], s->addr[1], s->addr[2], s->addr[3], (s->port[0] << 8) | s->port[1]);
}

static int find(BINDING *list, int n, const char *key)
{
    for (int i = 0; i < n; i++) if (strcmp(list[i].key, key) == 0) return i;
    return -1;
}

uint32_t HttpInitialize(HTTPAPI_VERSION version, uint32_t flags, void *reserved) { return ERROR_SUCCESS; }
uint32_t HttpTerminate(uint32_t flags, void *reserved) { return ERROR_SUCCESS; }

uint32_t HttpSetServiceConfiguration(void *service, int id, SSL_SET *set, uint32_t length, void *overlapped)
{
    BINDING list[MAX_BINDINGS];
    int n = load(list);
    char key[64];
    if (id != SSL_CERT_INFO || !set || !set->KeyDesc.pIpPort || set->ParamDesc.SslHashLength > 64) return ERROR_INVALID_PARAMETER;
    key_of(set->KeyDesc.pIpPort, key);
    if (find(list, n, key) >= 0) return ERROR_ALREADY_EXISTS;
    if (n == MAX_BINDINGS) return ERROR_INVALID_PARAMETER;
    strcpy(list[n].key, key);
    for (uint32_t i = 0; i < set->ParamDesc.SslHashLength; i++) sprintf(list[n].hash + 2 * i, "%02X", set->ParamDesc.pSslHash[i]);
    int i = 0;
    for (const uint16_t *s = set->ParamDesc.pSslCertStoreName; s && *s && i < 63; s++) list[n].store[i++] = (char)*s;
    list[n].store[i] = 0;
    if (!i) strcpy(list[n].store, "MY");
    return save(list, n + 1) ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

uint32_t HttpDeleteServiceConfiguration(void *service, int id, SSL_SET *set, uint32_t length, void *overlapped)
{
    BINDING list[MAX_BINDINGS];
    int n = load(list);
    char key[64];
    if (id != SSL_CERT_INFO || !set || !set->KeyDesc.pIpPort) return ERROR_INVALID_PARAMETER;
    key_of(set->KeyDesc.pIpPort, key);
    int at = find(list, n, key);
    if (at < 0) return ERROR_FILE_NOT_FOUND;
    memmove(list + at, list + at + 1, (n - at - 1) * sizeof(BINDING));
    return save(list, n - 1) ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

/* The answer is an SSL_SET followed by the hash bytes and the UTF-16 store name it points to. */
uint32_t HttpQueryServiceConfiguration(void *service, int id, SSL_QUERY *query, uint32_t inLength,
                                       uint8_t *out, uint32_t outLength, uint32_t *returnLength, void *overlapped)
{
    BINDING list[MAX_BINDINGS];
    int n = load(list);
    char key[64];
    if (id != SSL_CERT_INFO || !query || !query->KeyDesc.pIpPort) return ERROR_INVALID_PARAMETER;
    key_of(query->KeyDesc.pIpPort, key);
    int at = find(list, n, key);
    if (at < 0) return ERROR_FILE_NOT_FOUND;
    uint32_t hashLength = strlen(list[at].hash) / 2, storeLength = strlen(list[at].store);
    uint32_t needed = sizeof(SSL_SET) + sizeof(SOCKADDR) + hashLength + 2 * (storeLength + 1) + 1;
    if (returnLength) *returnLength = needed;
    if (!out || outLength < needed) return ERROR_INSUFFICIENT_BUFFER;
    memset(out, 0, needed);
    SSL_SET *set = (SSL_SET *)out;
    SOCKADDR *address = (SOCKADDR *)(out + sizeof(SSL_SET));
    *address = *query->KeyDesc.pIpPort;
    set->KeyDesc.pIpPort = address;
    uint8_t *hash = out + sizeof(SSL_SET) + sizeof(SOCKADDR);
    for (uint32_t i = 0; i < hashLength; i++) sscanf(list[at].hash + 2 * i, "%2hhx", hash + i);
    set->ParamDesc.SslHashLength = hashLength;
    set->ParamDesc.pSslHash = hash;
    uint16_t *store = (uint16_t *)(((uintptr_t)(hash + hashLength) + 1) & ~(uintptr_t)1);
    for (uint32_t i = 0; i <= storeLength; i++) store[i] = (uint8_t)list[at].store[i];
    set->ParamDesc.pSslCertStoreName = store;
    return ERROR_SUCCESS;
}
