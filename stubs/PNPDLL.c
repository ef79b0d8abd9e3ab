/* Stand-in for PNPDLL.DLL, the fiscal printer's Windows driver, where neither the driver nor the
   printer can be had. Built into a shared library named PNPDLL.DLL, it keeps whether the port is
   open and which document is open, and appends what the printer would print to papel.txt in the
   working directory. Every call returns a malloc'd string, which .NET frees: "OK" when the call
   fits the state, otherwise what is wrong. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define S(x) ((x) ? (x) : "")
/* docs: NULL when any document may be open, "" when none may be, else the documents allowed. */
#define EXIGE(docs) do { const char *e = estado(docs); if (e) return strdup(e); } while (0)

static int puerto;               /* open port, 0 when closed */
static char doc;                 /* 'F' invoice, 'D' credit note, 'N' non-fiscal, 0 none */
static double total, ventas;     /* open document's total; sales since the last Z report */
static int ultimo, documentos;   /* last document closed; fiscal documents since the last Z */

static const char *estado(const char *docs) {
    if (!puerto) return "Puerto cerrado";
    if (!docs) return NULL;
    if (!*docs) return doc ? "Ya hay un documento abierto" : NULL;
    if (!doc) return "No hay documento abierto";
    return strchr(docs, doc) ? NULL : "El documento abierto no admite esto";
}

static char *papel(const char *formato, ...) {
    FILE *f = fopen("papel.txt", "a");
    if (!f) return strdup("No se puede imprimir");
    va_list args;
    va_start(args, formato);
    vfprintf(f, formato, args);
    va_end(args);
    fclose(f);
    return strdup("OK");
}

char *PFabrepuerto(const char *numero) {
    if (atoi(S(numero)) <= 0) return strdup("Puerto invalido");
    puerto = atoi(numero);
    return strdup("OK");
}

char *PFcierrapuerto(void) { EXIGE(NULL); puerto = 0; return strdup("OK"); }

char *PFabrefiscal(const char *razon, const char *rif) {
    EXIGE(""); doc = 'F'; total = 0;
    return papel("FACTURA\n%s\nRIF: %s\n", S(razon), S(rif));
}

char *PFDevolucion(const char *razon, const char *rif, const char *comp, const char *maqui,
                   const char *fecha, const char *hora) {
    EXIGE(""); doc = 'D'; total = 0;
    return papel("NOTA DE CREDITO\n%s\nRIF: %s\nFACTURA: %s MAQUINA: %s\nFECHA: %s %s\n",
                 S(razon), S(rif), S(comp), S(maqui), S(fecha), S(hora));
}

char *PFrenglon(const char *descripcion, const char *cantidad, const char *monto, const char *iva) {
    EXIGE("FD"); total += atof(S(cantidad)) * atof(S(monto));
    return papel("%s\n%s x %s IVA %s\n", S(descripcion), S(cantidad), S(monto), S(iva));
}

char *PFTfiscal(const char *texto) { EXIGE("FD"); return papel("%s\n", S(texto)); }

char *PFDescuento(const char *barra, const char *monto) {
    EXIGE("FD"); total -= atof(S(monto));
    return papel("DESCUENTO %s -%s\n", S(barra), S(monto));
}

char *PFBarra(const char *barra) { EXIGE("FD"); return papel("BARRA %s\n", S(barra)); }

char *PFparcial(void) { EXIGE("FD"); return papel("SUBTOTAL %.2f\n", total); }

char *PFtotal(void) {
    EXIGE("FD");
    ventas += doc == 'D' ? -total : total;
    doc = 0; documentos++;
    return papel("TOTAL %.2f\nDOCUMENTO %d\n", total, ++ultimo);
}

char *PFAbreNF(void) { EXIGE(""); doc = 'N'; return papel("NO FISCAL\n"); }

char *PFLineaNF(const char *linea) { EXIGE("N"); return papel("%s\n", S(linea)); }

char *PFCierraNF(void) { EXIGE("N"); doc = 0; return papel("FIN NO FISCAL %d\n", ++ultimo); }

char *PFCortar(void) { EXIGE(NULL); return papel("----- corte -----\n"); }

char *PFGaveta(void) { EXIGE(NULL); return papel("[gaveta abierta]\n"); }

char *PFComando(const char *comando) { EXIGE(NULL); return papel("COMANDO %s\n", S(comando)); }

char *PFrepx(void) {
    EXIGE("");
    return papel("REPORTE X\nDOCUMENTOS %d VENTAS %.2f\n", documentos, ventas);
}

char *PFrepz(void) {
    EXIGE("");
    char *r = papel("REPORTE Z\nDOCUMENTOS %d VENTAS %.2f\n", documentos, ventas);
    documentos = 0; ventas = 0;
    return r;
}

char *PFultimo(void) {
    char numero[16];
    EXIGE(NULL);
    snprintf(numero, sizeof numero, "%d", ultimo);
    return strdup(numero);
}

/* "D" asks for the open document, "T" for its total so far. */
char *PFestatus(const char *que) {
    char texto[32];
    EXIGE(NULL);
    if (!strcmp(S(que), "D")) snprintf(texto, sizeof texto, "%c", doc ? doc : '0');
    else if (!strcmp(S(que), "T")) snprintf(texto, sizeof texto, "%.2f", total);
    else snprintf(texto, sizeof texto, "Estatus desconocido");
    return strdup(texto);
}
