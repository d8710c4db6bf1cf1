/* A stand-in for ME30S.dll, the ME30S card terminal's native library (no terminal here). The card presented is
 * ME30S_CARD, as the README says; a sale is posted to GATEWAY_URL followed by "Sale". */
#include <ctype.h>
#include <netdb.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/time.h>
#include <unistd.h>

static char cid[128], device[128], card[6][128], order[4][64], reply[256];
static int connection;

static void text(const uint16_t *s, char *out, size_t size) {
    size_t i = 0;
    for (; s && s[i] && i + 1 < size; i++) out[i] = (char)s[i];
    out[i] = 0;
}

/* A BSTR: Mono frees it with free() on the pointer less 4 bytes. */
static uint16_t *bstr(const char *s) {
    uint32_t n = strlen(s), *p = malloc(4 + 2 * n + 2);
    uint16_t *w = (uint16_t *)(p + 1);
    *p = 2 * n;
    for (uint32_t i = 0; i <= n; i++) w[i] = (unsigned char)s[i];
    return w;
}

static void field(char *body, size_t size, const char *name, const char *value) {
    size_t n = strlen(body);
    n += snprintf(body + n, size - n, "%s%s=", n ? "&" : "", name);
    for (; *value && n + 4 < size; value++)
        n += snprintf(body + n, size - n, isalnum((unsigned char)*value) || strchr("-._~", *value) ? "%c" : "%%%02X", (unsigned char)*value);
}

static void post(double amount) {
    const char *url = getenv("GATEWAY_URL");
    char host[256], port[16] = "80", path[512] = "/", body[2048] = "", money[32], request[4096];
    struct addrinfo *address;
    if (!url || sscanf(url, "http://%255[^:/]:%15[0-9]%511s", host, port, path) < 1 || getaddrinfo(host, port, NULL, &address)) return;
    const char *names[] = {"OrderNumber", "CID", "Amount", "AuthCode", "ApplId", "CardType", "POSEntryMode"};
    const char *values[] = {order[0], cid, money, order[2], card[4], card[5], card[2]};
    snprintf(money, sizeof money, "%.2f", amount);
    for (int i = 0; i < 7; i++) field(body, sizeof body, names[i], values[i]);
    int s = socket(address->ai_family, SOCK_STREAM, 0);
    if (connect(s, address->ai_addr, address->ai_addrlen) == 0) {
        int n = snprintf(request, sizeof request, "POST %sSale HTTP/1.0\r\nHost: %s\r\nContent-Type: application/x-www-form-urlencoded\r\nContent-Length: %zu\r\n\r\n%s", path, host, strlen(body), body);
        if (write(s, request, n) == n)
            while (read(s, request, sizeof request) > 0) {}
    }
    close(s);
    freeaddrinfo(address);
}

uint16_t *ME30SInit(const uint16_t *CID, const uint16_t *SignatureKey) {
    text(CID, cid, sizeof cid);
    return bstr("Initialized");
}

static void forget(void) {
    memset(card, 0, sizeof card);
    memset(order, 0, sizeof order);
}

uint16_t *ME30SReset(void) {
    forget();
    return bstr("Reset");
}

uint16_t *ME30SDestroy(void) {
    forget();
    cid[0] = device[0] = 0;
    connection = 0;
    return bstr("Destroyed");
}

uint16_t *ME30SConnect(const uint16_t *DeviceName, int ConnectionType) {
    text(DeviceName, device, sizeof device);
    connection = ConnectionType;
    return bstr("Connected");
}

uint16_t *ME30SGetDeviceInfo(void) {
    snprintf(reply, sizeof reply, "Device=%s ConnectionType=%d", device, connection);
    return bstr(reply);
}

uint16_t *ME30SConsume(double nAmount, const uint16_t *sCartID, const uint16_t *sCallbackURL, const uint16_t *sEmail, int DoNotSubmitToGateway, int TestMode) {
    const char *presented = getenv("ME30S_CARD");
    struct timeval now;
    gettimeofday(&now, NULL);
    forget();
    snprintf(order[0], sizeof order[0], "%ld%06ld", (long)now.tv_sec, (long)now.tv_usec);
    int approved = presented && *presented;
    for (int i = 0; i < 6 && presented; i++) {
        const char *bar = strchr(presented, '|');
        snprintf(card[i], sizeof card[i], "%.*s", (int)(bar ? bar - presented : strlen(presented)), presented);
        presented = bar ? bar + 1 : NULL;
    }
    strcpy(order[1], approved ? "Approved" : "Failed");
    snprintf(order[2], sizeof order[2], approved ? "%06ld" : "", (long)now.tv_usec);
    strcpy(order[3], approved ? "Transaction approved" : "No card presented");
    if (approved && !DoNotSubmitToGateway) post(nAmount);
    return bstr(order[1]);
}

uint16_t *ME30SGetOrderDetails(int valueType) { return bstr(valueType >= 0 && valueType < 4 ? order[valueType] : ""); }
uint16_t *ME30SGetPAN(void) { return bstr(card[0]); }
uint16_t *ME30SGetCardHolderName(void) { return bstr(card[1]); }
uint16_t *ME30SGetPOSEntryMode(void) { return bstr(card[2]); }
uint16_t *ME30SGetIssuerAndBrand(void) { return bstr(card[3]); }
uint16_t *ME30SGetPIN(void) { return bstr(*card[0] ? "****" : ""); }
uint16_t *ME30SGetTrack2(void) { return bstr(card[0]); }
uint16_t *ME30SGetDE55(void) { return bstr(card[4]); }
uint16_t *ME30SGetDE55TC(void) { return bstr(card[4]); }
