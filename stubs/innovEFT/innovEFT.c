/* Stand-in for the payment terminal's driver innovEFT.dll (a device): takes the purchase-request
   XML and answers a purchase-response whose HostResponse holds a code then a message, worked out
   from the request like a test host does from the amount (<Amnt>, in minor units):
     not a number          12 INVALID TRANSACTION
     zero or less          13 INVALID AMOUNT
     minor part .51        51 INSUFFICIENT FUNDS
     minor part .91        91 HOST CONNECTION FAILED
     otherwise             00 APPROVED
   The reply is malloc'd: Mono frees it. Build: gcc -shared -fPIC -o libinnovEFT.so innovEFT.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static void element(const char *xml, const char *tag, char *out, size_t size)
{
    char open[64];
    const char *start, *end;
    size_t n;
    out[0] = 0;
    snprintf(open, sizeof open, "<%s>", tag);
    start = xml ? strstr(xml, open) : NULL;
    if (!start) return;
    start += strlen(open);
    end = strchr(start, '<');
    n = end ? (size_t)(end - start) : strlen(start);
    if (n >= size) n = size - 1;
    memcpy(out, start, n);
    out[n] = 0;
}

char *innovEFT(int mode, int type, const char *request)
{
    char amount[64], posref[128], *endp, *reply;
    const char *code = "00", *message = "APPROVED";
    long long minor;
    size_t size;
    element(request, "Amnt", amount, sizeof amount);
    element(request, "POSReferenceNumber", posref, sizeof posref);
    minor = strtoll(amount, &endp, 10);
    if (amount[0] == 0 || *endp != 0) { code = "12"; message = "INVALID TRANSACTION"; }
    else if (minor <= 0) { code = "13"; message = "INVALID AMOUNT"; }
    else if (minor % 100 == 51) { code = "51"; message = "INSUFFICIENT FUNDS"; }
    else if (minor % 100 == 91) { code = "91"; message = "HOST CONNECTION FAILED"; }
    size = 512 + strlen(amount) + strlen(posref);
    reply = malloc(size);
    snprintf(reply, size,
             "<?xml version=\"1.0\"?><purchase-response><TransactionOutput><HostResponse>"
             "<ResponseCode>%s</ResponseCode><ResponseMessage>%s</ResponseMessage></HostResponse>"
             "<Mode>%d</Mode><Type>%d</Type><Amnt>%s</Amnt><POSReferenceNumber>%s</POSReferenceNumber>"
             "</TransactionOutput></purchase-response>",
             code, message, mode, type, amount, posref);
    return reply;
}
