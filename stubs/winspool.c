/*
 * Stand-in for the Windows spooler (winspool.Drv), for machines with no printer: each document
 * sent to a printer is appended to a file named after the printer, in the folder that the
 * environment variable IMPRESORAS names (the current folder when it is unset). Mono loads it as
 * libwinspool.Drv.so from beside the assemblies.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

int OpenPrinterA(const char *impresora, FILE **handle, void *defaults) {
    const char *carpeta = getenv("IMPRESORAS");
    char ruta[4096];
    snprintf(ruta, sizeof ruta, "%s/%s", carpeta ? carpeta : ".", impresora);
    for (char *c = ruta + strlen(ruta) - strlen(impresora); *c; c++)
        if (*c == '/') *c = '_';
    *handle = fopen(ruta, "ab");
    return *handle != NULL;
}

int StartDocPrinterA(FILE *handle, int nivel, void *documento) { return handle != NULL; }

int StartPagePrinter(FILE *handle) { return handle != NULL; }

int WritePrinter(FILE *handle, const void *datos, int cantidad, int *escritos) {
    *escritos = (int) fwrite(datos, 1, (size_t) cantidad, handle);
    return *escritos == cantidad;
}

int EndPagePrinter(FILE *handle) { return handle != NULL && handle != (FILE *) -1 && fflush(handle) == 0; }

int EndDocPrinter(FILE *handle) { return fflush(handle) == 0; }

int ClosePrinter(FILE *handle) { return fclose(handle) == 0; }
