/* impresora.h: what the library half (fenvalix2fpi.c) and the printer stand-in (impresora.c) share. */
#ifndef IMPRESORA_H
#define IMPRESORA_H
#include <stdint.h>

#define MAX_CAMPOS 48
#define MAX_TEXTO  160

/* One message field, in the printer's single-byte Latin-1. */
typedef struct {
    uint32_t len;
    unsigned char txt[MAX_TEXTO];
} campo_t;

/* Loads the memory of printer usPuerto; 0 when the port opens. */
uint32_t impresora_abrir(uint16_t usPuerto);
uint32_t impresora_cerrar(void);
/* Answers one message; returns the communication error (0 = OK) and fills the answer fields. */
uint32_t impresora_procesar(const campo_t *pedido, int nPedido, campo_t *respuesta, int *nRespuesta);

#endif
