/* fenvalix2fpi.c: stand-in for the printer maker's native library fenvalix2fpi.dll, built as
 * libfenvalix2fpi.so for Mono. It builds the outgoing message field by field, hands it to the
 * printer stand-in (impresora.c) in place of the serial port, and serves the answer fields.
 *
 * Strings arrive as Mono marshals VBByRefStr: UTF-8, and after the call Mono rebuilds the string
 * from the first N bytes of the buffer, N being its length in characters. So every buffer is
 * rewritten so that those N bytes never end inside a character. */
#include <string.h>
#include "impresora.h"

static campo_t pedido[MAX_CAMPOS];
static int nPedido;
static campo_t respuesta[MAX_CAMPOS];
static int nRespuesta;
static uint32_t uiUltimoError;

/* Reads one UTF-8 character at p into *cp and returns its byte count; a stray byte counts as
 * the Latin-1 character of the same value. */
static int leer_utf8(const unsigned char *p, uint32_t *cp)
{
    int n, i;

    if (p[0] < 0x80) { *cp = p[0]; return 1; }
    if ((p[0] & 0xE0) == 0xC0) { n = 2; *cp = p[0] & 0x1F; }
    else if ((p[0] & 0xF0) == 0xE0) { n = 3; *cp = p[0] & 0x0F; }
    else if ((p[0] & 0xF8) == 0xF0) { n = 4; *cp = p[0] & 0x07; }
    else { *cp = p[0]; return 1; }
    for (i = 1; i < n; i++) {
        if ((p[i] & 0xC0) != 0x80) { *cp = p[0]; return 1; }
        *cp = (*cp << 6) | (p[i] & 0x3F);
    }
    return n;
}

static size_t caracteres(const unsigned char *p)
{
    size_t n = 0;
    uint32_t cp;

    while (*p) { p += leer_utf8(p, &cp); n++; }
    return n;
}

void GetApiVersion(char *szVersion)
{
    static const char sVersion[] = "fenvalix2fpi stand-in 1.0";
    size_t n = sizeof sVersion - 1;

    if (!szVersion) return;
    if (n > strlen(szVersion)) n = strlen(szVersion);
    memcpy(szVersion, sVersion, n);
}

/* No registry here: the running Mono is the .NET runtime asked about. */
int32_t CheckRegistryKeyExistance(char *szVersion)
{
    (void)szVersion;
    return 1;
}

uint32_t OpenSerialPort(uint16_t wSerialPort, uint32_t dwBaudRate)
{
    if (wSerialPort == 0) return 1;
    if (dwBaudRate != 9600 && dwBaudRate != 19200 && dwBaudRate != 38400 &&
        dwBaudRate != 57600 && dwBaudRate != 115200) return 1;
    return impresora_abrir(wSerialPort);
}

uint32_t CloseSerialPort(void)
{
    return impresora_cerrar();
}

void PurgeMessage(void)
{
    nPedido = 0;
}

/* Takes lFieldLength characters of the field (fewer if it is shorter) as Latin-1. */
uint32_t AddMessageField(char *szField, uint32_t lFieldLength)
{
    unsigned char *p = (unsigned char *)szField, *w = p;
    campo_t *c;
    uint32_t cp;

    if (nPedido >= MAX_CAMPOS) return 1;
    c = &pedido[nPedido++];
    c->len = 0;
    if (!p) return 0;
    while (*p) {
        p += leer_utf8(p, &cp);
        if (c->len < lFieldLength && c->len < MAX_TEXTO)
            c->txt[c->len++] = cp <= 0xFF ? (unsigned char)cp : '?';
        *w++ = cp < 0x80 ? (unsigned char)cp : '?';
    }
    return 0;
}

uint32_t SendSerialMessage(void)
{
    nRespuesta = 0;
    uiUltimoError = impresora_procesar(pedido, nPedido, respuesta, &nRespuesta);
    return 0;
}

/* The exchange is over by the time SendSerialMessage returns, so the state is never 2 here. */
uint32_t GetCommunicationState(void)
{
    return 0;
}

uint32_t GetLastCommError(void)
{
    return uiUltimoError;
}

/* Answer field lAnswerField (from 1) as UTF-8, cut at a whole character within the string's
 * length, the rest of the buffer padded with spaces; lFieldLength counts its characters. */
uint32_t GetMessageField(char *szField, uint32_t *lFieldLength, uint32_t lAnswerField)
{
    unsigned char *p = (unsigned char *)szField;
    size_t nBytes, nCaracteres, usados = 0;
    const campo_t *c;
    uint32_t i, n = 0;

    *lFieldLength = 0;
    if (!p || lAnswerField < 1 || lAnswerField > (uint32_t)nRespuesta) return 0;
    nBytes = strlen(szField);
    nCaracteres = caracteres(p);
    c = &respuesta[lAnswerField - 1];
    for (i = 0; i < c->len; i++) {
        unsigned char b = c->txt[i];
        if (b < 0x80) {
            if (usados + 1 > nCaracteres) break;
            p[usados++] = b;
        } else {
            if (usados + 2 > nCaracteres) break;
            p[usados++] = 0xC0 | (b >> 6);
            p[usados++] = 0x80 | (b & 0x3F);
        }
        n++;
    }
    memset(p + usados, ' ', nBytes - usados);
    *lFieldLength = n;
    return 1;
}
