/* impresora.c: plain stand-in for the fiscal printer at the end of the serial port. It answers
 * each message from what it is sent and what it holds: its memory (clock, fiscalization data,
 * header and trailer lines, document numbers, day totals, Z records in the fiscal memory, closed
 * documents with their items in the audit memory) lives in fenvalix-COM<n>.dat in the working
 * folder, loaded at open and saved after each exchange; what it would print is appended to
 * fenvalix-COM<n>.txt (its paper). Only its identity (brand, model, serials, firmware) is fixed.
 * Amounts are cents, quantities thousandths, rates hundredths of a percent. */
#define _DEFAULT_SOURCE
#include <stdarg.h>
#include <stddef.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "impresora.h"

#define MAX_ITEMS 24
#define MAX_DOCS  120
#define MAX_Z     100

/* Communication errors. */
#define OK             0
#define ERR_PUERTO     1   /* port not open */
#define ERR_COMANDO    2   /* unknown command */
#define ERR_CAMPO      3   /* missing or malformed field */
#define ERR_ESTADO     4   /* not allowed with the document state */
#define ERR_PAGO       5   /* payments do not cover the total */
#define ERR_FIN        6   /* no report or reading under way, or past its last record */
#define ERR_MEMORIA    7   /* memory full */
#define ERR_NO_EXISTE  8   /* document not found */

typedef struct {
    uint8_t tipo, impuesto;
    uint32_t cantidad, precio;
    char codigo[24], descripcion[64];
} item_t;

typedef struct {
    uint8_t tipo, anulado;          /* 0 factura, 1 nota de credito, 2 nota de debito */
    uint32_t numero, numeroZ, numeroRef, nDescuentos;
    uint16_t dv, nItems;
    char fecha[9], hora[7], ruc[24], nombre[104], serialRef[24];
    int64_t venta[6], impuesto[6]; /* 0 exento, 1..5 tax types */
    int64_t descuento, pagado;
    item_t items[MAX_ITEMS];
} documento_t;

typedef struct {                    /* day totals; a Z record once closed */
    uint32_t numeroZ;
    char fecha[9], hora[7], fechaIni[9], horaIni[7];
    int64_t venta[3][5], impuesto[3][5]; /* by document type: 0 exento, 1..4 */
    int64_t descuentos;
    uint32_t nDescuentos, facturaIni, facturaFin, anulados, nNC, nND, nNoFiscales, ultimaNC, ultimaND;
} jornada_t;

typedef struct {
    char firma[8];
    int64_t desfaseReloj;
    char ruc[24], razon[64], direccion[64], comercial[64], razonDist[64], rucDist[24];
    uint16_t dv, dvDist, tasa[6];
    uint8_t fiscalizada, abierto, fuente, ancho;    /* abierto: 0 none, 1 fiscal, 2 non-fiscal */
    uint16_t mecanismo;
    char encabezado[6][49], cola[6][49];
    uint32_t ultimoDoc[3], ultimoCNF, ultimoZ, ultimoError, nZ, nDocs;
    documento_t actual;
    jornada_t dia;
    jornada_t z[MAX_Z];
    documento_t docs[MAX_DOCS];     /* last: saved up to nDocs */
} memoria_t;

static const char FIRMA[8] = "FPISIM1";
static memoria_t mem;
static int iPuerto;

/* The report or reading under way: 'f' MF report, 'F' MF reading, 'a' MA report, 'A' MA reading. */
static struct {
    char tipo;
    uint32_t sel[MAX_DOCS > MAX_Z ? MAX_DOCS : MAX_Z], n, pos;
    int doc, item;
} cur;

static const campo_t *ped;
static int nped;
static campo_t *res;
static int *nres;

/* ---------------------------------------------------------------- memory and paper */

static void archivo(char *s, size_t n, const char *ext)
{
    snprintf(s, n, "fenvalix-COM%d.%s", iPuerto, ext);
}

static void guardar(void)
{
    char s[64];
    FILE *f;

    archivo(s, sizeof s, "dat");
    if ((f = fopen(s, "wb")) == NULL) return;
    fwrite(&mem, offsetof(memoria_t, docs) + mem.nDocs * sizeof(documento_t), 1, f);
    fclose(f);
}

uint32_t impresora_abrir(uint16_t usPuerto)
{
    static const uint16_t tasas[6] = { 0, 700, 1000, 1500, 0, 0 };
    char s[64];
    FILE *f;

    iPuerto = usPuerto;
    memset(&mem, 0, sizeof mem);
    memset(&cur, 0, sizeof cur);
    archivo(s, sizeof s, "dat");
    if ((f = fopen(s, "rb")) != NULL) {
        if (fread(&mem, 1, sizeof mem, f) < offsetof(memoria_t, docs) ||
            memcmp(mem.firma, FIRMA, sizeof FIRMA) != 0 || mem.nDocs > MAX_DOCS || mem.nZ > MAX_Z)
            memset(&mem, 0, sizeof mem);
        fclose(f);
    }
    if (memcmp(mem.firma, FIRMA, sizeof FIRMA) != 0) {
        memcpy(mem.firma, FIRMA, sizeof FIRMA);
        memcpy(mem.tasa, tasas, sizeof tasas);
        mem.ancho = 40;
    }
    return OK;
}

uint32_t impresora_cerrar(void)
{
    if (!iPuerto) return ERR_PUERTO;
    guardar();
    iPuerto = 0;
    return OK;
}

/* Appends one line to the paper, Latin-1 turned into UTF-8. */
static void papel(const char *fmt, ...)
{
    char s[64], linea[512];
    const unsigned char *p;
    va_list ap;
    FILE *f;

    va_start(ap, fmt);
    vsnprintf(linea, sizeof linea, fmt, ap);
    va_end(ap);
    archivo(s, sizeof s, "txt");
    if ((f = fopen(s, "ab")) == NULL) return;
    for (p = (const unsigned char *)linea; *p; p++) {
        if (*p < 0x80) fputc(*p, f);
        else { fputc(0xC0 | (*p >> 6), f); fputc(0x80 | (*p & 0x3F), f); }
    }
    fputc('\n', f);
    fclose(f);
}

/* ---------------------------------------------------------------- fields */

static void texto(int i, char *dst, size_t cap)
{
    size_t n = ped[i].len < cap - 1 ? ped[i].len : cap - 1;

    memcpy(dst, ped[i].txt, n);
    dst[n] = 0;
}

/* Field i as a whole number: digits only, within 32 bits. */
static int numero(int i, uint32_t *v)
{
    uint64_t n = 0;
    uint32_t k;

    if (i >= nped || ped[i].len == 0 || ped[i].len > 10) return 0;
    for (k = 0; k < ped[i].len; k++) {
        if (ped[i].txt[k] < '0' || ped[i].txt[k] > '9') return 0;
        n = n * 10 + (ped[i].txt[k] - '0');
    }
    if (n > UINT32_MAX) return 0;
    *v = (uint32_t)n;
    return 1;
}

static int dias_mes(int a, int m)
{
    static const int d[12] = { 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };
    return m == 2 && ((a % 4 == 0 && a % 100 != 0) || a % 400 == 0) ? 29 : d[m - 1];
}

/* Field i as AAAAMMDD into dst[9]. */
static int fecha(int i, char *dst)
{
    uint32_t v;
    int a, m, d;

    if (ped[i].len != 8 || !numero(i, &v)) return 0;
    a = v / 10000; m = v / 100 % 100; d = v % 100;
    if (a < 1970 || m < 1 || m > 12 || d < 1 || d > dias_mes(a, m)) return 0;
    texto(i, dst, 9);
    return 1;
}

static void r_txt(const char *s)
{
    campo_t *c = &res[(*nres)++];

    c->len = strlen(s) < MAX_TEXTO ? strlen(s) : MAX_TEXTO;
    memcpy(c->txt, s, c->len);
}

static void r_num(int64_t v)
{
    char s[24];

    snprintf(s, sizeof s, "%lld", (long long)v);
    r_txt(s);
}

/* ---------------------------------------------------------------- clock */

static void ahora(char *sFecha, char *sHora)
{
    time_t t = time(NULL) + (time_t)mem.desfaseReloj;
    struct tm tm;

    gmtime_r(&t, &tm);
    snprintf(sFecha, 9, "%04d%02d%02d", tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_mday);
    snprintf(sHora, 7, "%02d%02d%02d", tm.tm_hour, tm.tm_min, tm.tm_sec);
}

static uint32_t configurar_fecha_hora(void)
{
    char sFecha[9];
    uint32_t v;
    struct tm tm;

    if (nped != 3 || !fecha(1, sFecha) || ped[2].len != 6 || !numero(2, &v) ||
        v / 10000 > 23 || v / 100 % 100 > 59 || v % 100 > 59) return ERR_CAMPO;
    memset(&tm, 0, sizeof tm);
    tm.tm_year = atoi(sFecha) / 10000 - 1900;
    tm.tm_mon = atoi(sFecha) / 100 % 100 - 1;
    tm.tm_mday = atoi(sFecha) % 100;
    tm.tm_hour = v / 10000; tm.tm_min = v / 100 % 100; tm.tm_sec = v % 100;
    mem.desfaseReloj = (int64_t)timegm(&tm) - (int64_t)time(NULL);
    return OK;
}

/* ---------------------------------------------------------------- fiscal receipt */

static const char *NOMBRE_DOC[3] = { "FACTURA", "NOTA DE CREDITO", "NOTA DE DEBITO" };

static void calcular_impuestos(documento_t *d)
{
    int g;

    for (g = 1; g <= 5; g++) d->impuesto[g] = (d->venta[g] * mem.tasa[g] + 5000) / 10000;
}

static int64_t total(const documento_t *d)
{
    int64_t t = d->venta[0];
    int g;

    for (g = 1; g <= 5; g++) t += d->venta[g] + d->impuesto[g];
    return t;
}

static void inicio_jornada(void)
{
    if (!mem.dia.fechaIni[0]) ahora(mem.dia.fechaIni, mem.dia.horaIni);
}

static uint32_t abrir_cf(void)
{
    documento_t *d = &mem.actual;
    uint32_t uiTipo, uiDv, uiLogo, g;
    char s[24];

    if (nped != 11 || ped[1].len != 1 || !numero(1, &uiTipo) || uiTipo > 2 || !numero(6, &uiDv) ||
        !numero(10, &uiLogo)) return ERR_CAMPO;
    if (mem.abierto) return ERR_ESTADO;
    if (mem.nDocs >= MAX_DOCS) return ERR_MEMORIA;
    memset(d, 0, sizeof *d);
    d->tipo = uiTipo;
    d->numero = ++mem.ultimoDoc[uiTipo];
    d->numeroZ = mem.ultimoZ + 1;
    d->dv = uiDv;
    ahora(d->fecha, d->hora);
    texto(4, d->nombre, sizeof d->nombre);
    texto(5, d->ruc, sizeof d->ruc);
    texto(7, s, sizeof s);
    d->numeroRef = strtoul(s, NULL, 10);
    texto(9, d->serialRef, sizeof d->serialRef);
    mem.abierto = 1;
    inicio_jornada();
    for (g = 0; g < 6; g++) if (mem.encabezado[g][0]) papel("%s", mem.encabezado[g]);
    papel("%s %08u  %s %s", NOMBRE_DOC[uiTipo], d->numero, d->fecha, d->hora);
    papel("CLIENTE: %s  RUC: %s DV %02u", d->nombre, d->ruc, d->dv);
    if (d->numeroRef) papel("REF: %u %s", d->numeroRef, d->serialRef);
    r_num(d->numero);
    return OK;
}

static uint32_t item_cf(void)
{
    documento_t *d = &mem.actual;
    uint32_t uiTipo, uiCantidad, uiPrecio, uiImpuesto;
    int64_t monto;
    item_t *it;

    if (nped != 8 || !numero(1, &uiTipo) || uiTipo > 5 || !numero(4, &uiCantidad) ||
        !numero(6, &uiPrecio) || ped[7].len != 1 || !numero(7, &uiImpuesto) || uiImpuesto > 5)
        return ERR_CAMPO;
    if (mem.abierto != 1) return ERR_ESTADO;
    if (d->nItems >= MAX_ITEMS) return ERR_MEMORIA;
    monto = ((int64_t)uiCantidad * uiPrecio + 500) / 1000;
    if (uiTipo == 1 || uiTipo == 2 || uiTipo == 4) monto = -monto;
    if (d->venta[uiImpuesto] + monto < 0) return ERR_ESTADO;
    d->venta[uiImpuesto] += monto;
    calcular_impuestos(d);
    it = &d->items[d->nItems++];
    it->tipo = uiTipo;
    it->impuesto = uiImpuesto;
    it->cantidad = uiCantidad;
    it->precio = uiPrecio;
    texto(3, it->codigo, sizeof it->codigo);
    texto(2, it->descripcion, sizeof it->descripcion);
    papel("%s %u.%03u x %u.%02u  %lld.%02lld T%u", it->descripcion, uiCantidad / 1000, uiCantidad % 1000,
          uiPrecio / 100, uiPrecio % 100, (long long)(monto / 100), (long long)llabs(monto % 100), uiImpuesto);
    r_num(d->nItems);
    return OK;
}

static uint32_t subtotal_cf(void)
{
    documento_t *d = &mem.actual;
    uint32_t uiModo;
    int g;

    if (nped != 2 || !numero(1, &uiModo) || uiModo > 1) return ERR_CAMPO;
    if (mem.abierto != 1) return ERR_ESTADO;
    r_num(d->venta[0]);
    for (g = 1; g <= 5; g++) { r_num(d->venta[g]); r_num(d->impuesto[g]); }
    r_num(total(d));
    r_num(d->nItems);
    papel("SUBTOTAL %lld.%02lld", (long long)(total(d) / 100), (long long)(total(d) % 100));
    return OK;
}

static uint32_t descuento_cf(void)
{
    documento_t *d = &mem.actual;
    uint32_t uiTipo, uiPorcentaje;
    int64_t suma = 0, parte;
    char sDescr[64];
    int g;

    if (nped != 4 || !numero(1, &uiTipo) || uiTipo > 1 || !numero(3, &uiPorcentaje) || uiPorcentaje > 10000)
        return ERR_CAMPO;
    if (mem.abierto != 1) return ERR_ESTADO;
    for (g = 0; g <= 5; g++) {
        parte = (d->venta[g] * uiPorcentaje + 5000) / 10000;
        d->venta[g] += uiTipo ? parte : -parte;
        suma += parte;
    }
    calcular_impuestos(d);
    if (uiTipo == 0) { d->descuento += suma; d->nDescuentos++; }
    texto(2, sDescr, sizeof sDescr);
    papel("%s %u.%02u%% %s%lld.%02lld", sDescr, uiPorcentaje / 100, uiPorcentaje % 100, uiTipo ? "" : "-",
          (long long)(suma / 100), (long long)(suma % 100));
    r_num(total(d));
    return OK;
}

static uint32_t pago_cf(void)
{
    documento_t *d = &mem.actual;
    uint32_t uiTipo, uiForma, uiMonto;
    int64_t porPagar;
    char sDescr[64];

    if (nped != 5 || !numero(1, &uiTipo) || uiTipo > 1 || !numero(2, &uiForma) || uiForma > 9 ||
        !numero(4, &uiMonto)) return ERR_CAMPO;
    if (mem.abierto != 1) return ERR_ESTADO;
    if (uiTipo == 0 && uiMonto > d->pagado) return ERR_CAMPO;
    d->pagado += uiTipo ? (int64_t)uiMonto : -(int64_t)uiMonto;
    porPagar = total(d) - d->pagado;
    texto(3, sDescr, sizeof sDescr);
    papel("%s%s %u.%02u", uiTipo ? "" : "ANULA ", sDescr, uiMonto / 100, uiMonto % 100);
    r_num(porPagar > 0 ? porPagar : 0);
    r_num(porPagar < 0 ? -porPagar : 0);
    return OK;
}

static void guardar_documento(void)
{
    mem.docs[mem.nDocs++] = mem.actual;
    mem.abierto = 0;
}

static uint32_t cerrar_cf(void)
{
    documento_t *d = &mem.actual;
    jornada_t *j = &mem.dia;
    int g;

    if (nped != 1) return ERR_CAMPO;
    if (mem.abierto != 1) return ERR_ESTADO;
    if (d->pagado < total(d)) return ERR_PAGO;
    for (g = 0; g <= 4; g++) {
        j->venta[d->tipo][g] += d->venta[g];
        j->impuesto[d->tipo][g] += d->impuesto[g];
    }
    j->descuentos += d->descuento;
    j->nDescuentos += d->nDescuentos;
    if (d->tipo == 0) {
        if (!j->facturaIni) j->facturaIni = d->numero;
        j->facturaFin = d->numero;
    } else if (d->tipo == 1) {
        j->nNC++;
        j->ultimaNC = d->numero;
    } else {
        j->nND++;
        j->ultimaND = d->numero;
    }
    guardar_documento();
    papel("TOTAL %lld.%02lld  CAMBIO %lld.%02lld", (long long)(total(d) / 100), (long long)(total(d) % 100),
          (long long)((d->pagado - total(d)) / 100), (long long)((d->pagado - total(d)) % 100));
    for (g = 0; g < 6; g++) if (mem.cola[g][0]) papel("%s", mem.cola[g]);
    r_num(d->numero);
    r_num(total(d));
    return OK;
}

static uint32_t cancelar_cf(void)
{
    if (nped != 1) return ERR_CAMPO;
    if (mem.abierto != 1) return ERR_ESTADO;
    mem.actual.anulado = 1;
    mem.dia.anulados++;
    guardar_documento();
    papel("*** %s %08u ANULADA ***", NOMBRE_DOC[mem.actual.tipo], mem.actual.numero);
    return OK;
}

/* A text line, less the ESC attribute prefix LineaCNF and ComentarioCF may put before it. */
static uint32_t linea(uint8_t abierto)
{
    char s[MAX_TEXTO + 1], *p = s;

    if (nped != 2) return ERR_CAMPO;
    if (mem.abierto != abierto) return ERR_ESTADO;
    texto(1, s, sizeof s);
    if (p[0] == 27 && p[1]) p += (unsigned char)p[1] == 0x80 && strlen(p) >= 5 ? 5 : 2;
    papel("%s", p);
    return OK;
}

/* The 21 fields of a document header, as InformacionCF and the audit memory give them. */
static void r_maestro(const documento_t *d)
{
    int g;

    r_num(d->tipo);
    r_num(d->numero);
    r_txt(d->fecha);
    r_txt(d->hora);
    r_txt(d->ruc);
    r_num(d->dv);
    r_txt(d->nombre);
    r_num(d->venta[0]);
    for (g = 1; g <= 4; g++) { r_num(d->venta[g]); r_num(d->impuesto[g]); }
    r_num(d->descuento);
    r_num(d->nItems);
    r_num(d->anulado);
    r_num(d->numeroRef);
    r_txt(d->serialRef);
}

/* A document of the audit memory on paper: its header line, then one line an item. */
static void imprimir_documento(const char *sPrefijo, const documento_t *d)
{
    int i;

    papel("%s%s %08u %s %s Z %u%s  TOTAL %lld.%02lld", sPrefijo, NOMBRE_DOC[d->tipo], d->numero, d->fecha, d->hora,
          d->numeroZ, d->anulado ? " ANULADA" : "", (long long)(total(d) / 100), (long long)(total(d) % 100));
    for (i = 0; i < d->nItems; i++)
        papel("  %s %s %u x %u T%u", d->items[i].codigo, d->items[i].descripcion, d->items[i].cantidad,
              d->items[i].precio, d->items[i].impuesto);
}

/* ---------------------------------------------------------------- day and fiscal memory */

static void r_jornada(const jornada_t *j, int nCampos)
{
    int t, g;

    r_num(j->numeroZ);
    r_txt(j->fecha);
    r_txt(j->hora);
    r_txt(j->fechaIni);
    r_txt(j->horaIni);
    for (t = 0; t < 3; t++) {
        r_num(j->venta[t][0]);
        for (g = 1; g <= 4; g++) { r_num(j->venta[t][g]); r_num(j->impuesto[t][g]); }
    }
    r_num(j->nDescuentos);
    r_num(j->descuentos);
    r_num(j->facturaIni);
    r_num(j->facturaFin);
    r_num(j->anulados);
    r_num(j->nNC);
    r_num(j->nND);
    r_num(j->nNoFiscales);
    if (nCampos > 40) { r_num(j->ultimaNC); r_num(j->ultimaND); }
}

static void imprimir_jornada(const char *sTitulo, const jornada_t *j)
{
    int t, g;

    papel("%s No %u  %s %s  DESDE %s %s", sTitulo, j->numeroZ, j->fecha, j->hora, j->fechaIni, j->horaIni);
    for (t = 0; t < 3; t++) {
        papel("%s EXENTO %lld", NOMBRE_DOC[t], (long long)j->venta[t][0]);
        for (g = 1; g <= 4; g++)
            papel("%s TASA %d %lld IMPUESTO %lld", NOMBRE_DOC[t], g, (long long)j->venta[t][g],
                  (long long)j->impuesto[t][g]);
    }
    papel("DESCUENTOS %u %lld  FACTURAS %u-%u  ANULADOS %u  NC %u  ND %u  NO FISCALES %u", j->nDescuentos,
          (long long)j->descuentos, j->facturaIni, j->facturaFin, j->anulados, j->nNC, j->nND, j->nNoFiscales);
}

static uint32_t reporte_z(void)
{
    jornada_t *z;

    if (nped != 1) return ERR_CAMPO;
    if (mem.abierto) return ERR_ESTADO;
    if (mem.nZ >= MAX_Z) return ERR_MEMORIA;
    z = &mem.z[mem.nZ++];
    inicio_jornada();
    *z = mem.dia;
    z->numeroZ = ++mem.ultimoZ;
    ahora(z->fecha, z->hora);
    imprimir_jornada("REPORTE Z", z);
    memset(&mem.dia, 0, sizeof mem.dia);
    r_num(z->numeroZ);
    return OK;
}

static void jornada_actual(jornada_t *j)
{
    *j = mem.dia;
    j->numeroZ = mem.ultimoZ + 1;
    ahora(j->fecha, j->hora);
}

/* ---------------------------------------------------------------- reports and readings */

/* Selects Z records (bZ) or documents by number range (desde..hasta) or, with sDesde, by
 * AAAAMMDD dates; documents pass the filter when it is 0 or holds bit 1 << type. */
static uint32_t iniciar(char cTipo, int bZ, const char *sDesde, const char *sHasta, uint32_t desde,
                        uint32_t hasta, uint32_t filtro)
{
    uint32_t i, n = bZ ? mem.nZ : mem.nDocs;

    memset(&cur, 0, sizeof cur);
    for (i = 0; i < n; i++) {
        const char *f = bZ ? mem.z[i].fecha : mem.docs[i].fecha;
        uint32_t k = bZ ? mem.z[i].numeroZ : mem.docs[i].numeroZ;
        if (sDesde ? strcmp(f, sDesde) < 0 || strcmp(f, sHasta) > 0 : k < desde || k > hasta) continue;
        if (!bZ && filtro && !(filtro & (1u << mem.docs[i].tipo))) continue;
        cur.sel[cur.n++] = i;
    }
    cur.tipo = cTipo;
    cur.doc = -1;
    if ((cTipo == 'f' || cTipo == 'a') && sDesde)
        papel("REPORTE MEMORIA %s %s-%s  %u REGISTROS", bZ ? "FISCAL" : "AUDITORIA", sDesde, sHasta, cur.n);
    else if (cTipo == 'f' || cTipo == 'a')
        papel("REPORTE MEMORIA %s Z %u-%u  %u REGISTROS", bZ ? "FISCAL" : "AUDITORIA", desde, hasta, cur.n);
    r_num(cur.n);
    return OK;
}

static uint32_t iniciar_fechas(char cTipo, int bZ, int iCampo, int nCampos)
{
    char sDesde[9], sHasta[9];
    uint32_t filtro = 0;

    if (nped != nCampos || !fecha(iCampo, sDesde) || !fecha(iCampo + 1, sHasta) ||
        (nCampos > iCampo + 2 && !numero(iCampo + 2, &filtro))) return ERR_CAMPO;
    return iniciar(cTipo, bZ, sDesde, sHasta, 0, 0, filtro);
}

static uint32_t iniciar_z(char cTipo, int bZ, int nCampos)
{
    uint32_t desde, hasta, filtro = 0;

    if (nped != nCampos || !numero(1, &desde) || !numero(2, &hasta) || (nCampos > 3 && !numero(3, &filtro)))
        return ERR_CAMPO;
    return iniciar(cTipo, bZ, NULL, NULL, desde, hasta, filtro);
}

static uint32_t siguiente(char cTipo)
{
    if (nped != 1) return ERR_CAMPO;
    if (cur.tipo != cTipo || cur.pos >= cur.n) return ERR_FIN;
    if (cTipo == 'f' || cTipo == 'F') {
        const jornada_t *z = &mem.z[cur.sel[cur.pos++]];
        r_jornada(z, 40);
        if (cTipo == 'f') imprimir_jornada("Z", z);
    } else {
        const documento_t *d = &mem.docs[cur.sel[cur.pos]];
        cur.doc = cur.sel[cur.pos++];
        cur.item = 0;
        r_maestro(d);
        if (cTipo == 'a') imprimir_documento("", d);
    }
    return OK;
}

static uint32_t siguiente_item(void)
{
    const item_t *it;

    if (nped != 1) return ERR_CAMPO;
    if (cur.tipo != 'A' || cur.doc < 0 || cur.item >= mem.docs[cur.doc].nItems) return ERR_FIN;
    it = &mem.docs[cur.doc].items[cur.item++];
    r_num(it->tipo);
    r_txt(it->codigo);
    r_num(it->cantidad);
    r_txt(it->descripcion);
    r_num(it->precio);
    r_num(it->impuesto);
    return OK;
}

static uint32_t finalizar(char cTipo)
{
    if (nped != 1) return ERR_CAMPO;
    if (cur.tipo != cTipo) return ERR_FIN;
    if (cTipo == 'f' || cTipo == 'a') papel("FIN REPORTE");
    memset(&cur, 0, sizeof cur);
    return OK;
}

static uint32_t busqueda_reimpresion(void)
{
    uint32_t uiModo, uiTipo, uiNumero, i;
    const documento_t *d = NULL;

    if (nped != 4 || !numero(1, &uiModo) || uiModo > 1 || !numero(2, &uiTipo) || !numero(3, &uiNumero))
        return ERR_CAMPO;
    for (i = mem.nDocs; i-- > 0 && !d;)
        if (mem.docs[i].tipo == uiTipo && mem.docs[i].numero == uiNumero) d = &mem.docs[i];
    if (!d) return ERR_NO_EXISTE;
    if (uiModo == 1) imprimir_documento("*** COPIA *** ", d);
    r_maestro(d);
    return OK;
}

/* ---------------------------------------------------------------- settings */

static uint32_t configurar_fiscalizacion(void)
{
    uint32_t uiDv, uiDvDist, uiTasa[5];
    int g;

    if (nped != 14 || !numero(2, &uiDv) || !numero(8, &uiDvDist)) return ERR_CAMPO;
    for (g = 0; g < 5; g++) if (!numero(9 + g, &uiTasa[g]) || uiTasa[g] > 10000) return ERR_CAMPO;
    texto(1, mem.ruc, sizeof mem.ruc);
    texto(3, mem.razon, sizeof mem.razon);
    texto(4, mem.direccion, sizeof mem.direccion);
    texto(5, mem.comercial, sizeof mem.comercial);
    texto(6, mem.razonDist, sizeof mem.razonDist);
    texto(7, mem.rucDist, sizeof mem.rucDist);
    mem.dv = uiDv;
    mem.dvDist = uiDvDist;
    for (g = 0; g < 5; g++) mem.tasa[g + 1] = uiTasa[g];
    mem.fiscalizada = 1;
    return OK;
}

static uint32_t obtener_fiscalizacion(void)
{
    int g;

    if (nped != 1) return ERR_CAMPO;
    r_txt(mem.razon);
    r_txt(mem.direccion);
    r_txt(mem.ruc);
    r_num(mem.dv);
    r_txt(mem.comercial);
    r_txt(mem.razonDist);
    r_txt(mem.rucDist);
    r_num(mem.dvDist);
    for (g = 1; g <= 4; g++) r_num(mem.tasa[g]);
    return OK;
}

/* Header ('\'', '(') and trailer (')', '*') lines 1 to 6: set with text, get without. */
static uint32_t lineas(char (*lineas)[49], int bConfigurar)
{
    uint32_t uiLinea;

    if (nped != (bConfigurar ? 3 : 2) || !numero(1, &uiLinea)) return ERR_CAMPO;
    if (uiLinea < 1 || uiLinea > 6) return ERR_CAMPO;
    if (bConfigurar) texto(2, lineas[uiLinea - 1], 49);
    else r_txt(lineas[uiLinea - 1]);
    return OK;
}

static uint32_t configurar_fuente(void)
{
    uint32_t uiFuente, uiAncho;

    if (nped != 3 || !numero(1, &uiFuente) || uiFuente > 255 || !numero(2, &uiAncho) || uiAncho > 255)
        return ERR_CAMPO;
    mem.fuente = uiFuente;
    if (uiAncho) mem.ancho = uiAncho;
    r_num(mem.fuente);
    r_num(mem.ancho);
    return OK;
}

/* ---------------------------------------------------------------- dispatch */

uint32_t impresora_procesar(const campo_t *pedido, int nPedido, campo_t *respuesta, int *nRespuesta)
{
    char sFecha[9], sHora[7];
    uint32_t err = OK, v, anterior = mem.ultimoError;
    jornada_t j;

    if (!iPuerto) return ERR_PUERTO;
    ped = pedido;
    nped = nPedido;
    res = respuesta;
    nres = nRespuesta;
    if (nped < 1 || ped[0].len != 1) {
        err = ERR_COMANDO;
        goto fin;
    }
    switch (ped[0].txt[0]) {
    case ' ':
        r_num(anterior);
        r_num(mem.abierto);
        r_txt(mem.fiscalizada ? "FISCALIZADA" : "NO FISCALIZADA");
        break;
    case '!':
        r_txt("591"); r_num(1); r_num(0); r_txt("STANDIN"); r_txt("FPI-SIM"); r_num(1);
        r_num(MAX_Z); r_num(MAX_DOCS); r_num(MAX_Z - mem.nZ); r_num(MAX_DOCS - mem.nDocs);
        break;
    case '"':
        r_txt("SIM0000001"); r_txt("PRN0000001"); r_txt("KIT0000001"); r_txt("MF00000001"); r_txt("MA00000001");
        break;
    case '#': err = configurar_fecha_hora(); break;
    case '$': ahora(sFecha, sHora); r_txt(sFecha); r_txt(sHora); break;
    case '%': err = configurar_fiscalizacion(); break;
    case '&': err = obtener_fiscalizacion(); break;
    case '\'': err = lineas(mem.encabezado, 1); break;
    case '(': err = lineas(mem.encabezado, 0); break;
    case ')': err = lineas(mem.cola, 1); break;
    case '*': err = lineas(mem.cola, 0); break;
    case '+': err = configurar_fuente(); break;
    case '-':
        r_num(mem.mecanismo | (mem.abierto ? 4 : 0));
        mem.mecanismo = 0;
        break;
    case '.':
        if (nped != 2 || !numero(1, &v)) err = ERR_CAMPO;
        else while (v--) papel("");
        break;
    case '/':
        if (nped != 2 || !numero(1, &v) || v > 1) err = ERR_CAMPO;
        else mem.mecanismo |= 1 << v;
        break;
    case '@': err = abrir_cf(); break;
    case 'A': err = item_cf(); break;
    case 'B': err = subtotal_cf(); break;
    case 'C': err = descuento_cf(); break;
    case 'D': err = pago_cf(); break;
    case 'E': err = cerrar_cf(); break;
    case 'F': err = cancelar_cf(); break;
    case 'J': err = linea(1); break;
    case 'K':
        if (!mem.actual.numero) err = ERR_ESTADO;
        else r_maestro(&mem.actual);
        break;
    case '`':
        if (mem.abierto) err = ERR_ESTADO;
        else {
            mem.abierto = 2;
            inicio_jornada();
            ahora(sFecha, sHora);
            papel("DOCUMENTO NO FISCAL %08u  %s %s", ++mem.ultimoCNF, sFecha, sHora);
        }
        break;
    case 'a': err = linea(2); break;
    case 'b':
        if (mem.abierto != 2) err = ERR_ESTADO;
        else {
            mem.abierto = 0;
            mem.dia.nNoFiscales++;
            papel("FIN DOCUMENTO NO FISCAL %08u", mem.ultimoCNF);
            r_num(mem.ultimoCNF);
        }
        break;
    case 'p': err = reporte_z(); break;
    case 'q': jornada_actual(&j); imprimir_jornada("REPORTE X", &j); break;
    case 'r': jornada_actual(&j); r_jornada(&j, 42); break;
    case 't': err = iniciar_fechas('f', 1, 2, 4); break;
    case 'u': err = iniciar_z('f', 1, 3); break;
    case 'v': err = siguiente('f'); break;
    case 'w': err = finalizar('f'); break;
    case 'x': err = iniciar_fechas('a', 0, 1, 4); break;
    case 'y': err = iniciar_z('a', 0, 4); break;
    case 'z': err = siguiente('a'); break;
    case '{': err = finalizar('a'); break;
    case 160: err = iniciar_z('F', 1, 3); break;
    case 161: err = iniciar_fechas('F', 1, 1, 3); break;
    case 162: err = siguiente('F'); break;
    case 163: err = nped == 3 ? iniciar_z('A', 0, 3) : finalizar('F'); break;
    case 164: err = iniciar_fechas('A', 0, 1, 3); break;
    case 165: err = siguiente('A'); break;
    case 166: err = siguiente_item(); break;
    case 167: err = finalizar('A'); break;
    case 168: err = busqueda_reimpresion(); break;
    default: err = ERR_COMANDO; break;
    }
fin:
    if (err) *nRespuesta = 0;
    mem.ultimoError = err;
    guardar();
    return err;
}
