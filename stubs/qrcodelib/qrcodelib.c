/*
 * Stand-in for QRCodeLib.dll, the Windows DLL whose FastQRCode(text, file) modPDF.pfPDF_CBB
 * calls to get the QR code of a CFDI's verification text as a .bmp image.
 * Built by .ci/run as libQRCodeLib.so beside ZalriLio.exe (Mono looks for libQRCodeLib.so for
 * "QRCodeLib.dll"). The encoding is Debian's libqrencode (level M, 8-bit data); the image is a
 * 24-bit black-on-white BMP, 4 pixels a module, with the 4-module quiet zone. Backslashes in the
 * file's path are taken as '/'.
 */
#include <qrencode.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static void le(unsigned char *p, unsigned v, int n)
{
    for (int i = 0; i < n; i++) p[i] = (unsigned char)(v >> (8 * i));
}

void FastQRCode(const char *text, const char *file)
{
    enum { ESCALA = 4, MARGEN = 4 };
    QRcode *qr = QRcode_encodeString(text ? text : "", 0, QR_ECLEVEL_M, QR_MODE_8, 1);
    if (!qr) return;
    char *path = strdup(file);
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) { QRcode_free(qr); return; }

    int lado = (qr->width + 2 * MARGEN) * ESCALA;
    int fila = (lado * 3 + 3) & ~3;
    unsigned char cab[54] = { 'B', 'M' };
    le(cab + 2, 54 + fila * lado, 4);
    le(cab + 10, 54, 4);
    le(cab + 14, 40, 4);
    le(cab + 18, lado, 4);
    le(cab + 22, lado, 4);
    le(cab + 26, 1, 2);
    le(cab + 28, 24, 2);
    le(cab + 34, fila * lado, 4);
    le(cab + 38, 3780, 4);
    le(cab + 42, 3780, 4);
    fwrite(cab, 1, sizeof cab, f);

    unsigned char *renglon = calloc(1, fila);
    for (int y = lado - 1; y >= 0; y--) {          /* BMP rows go bottom-up */
        int my = y / ESCALA - MARGEN;
        for (int x = 0; x < lado; x++) {
            int mx = x / ESCALA - MARGEN;
            int negro = mx >= 0 && my >= 0 && mx < qr->width && my < qr->width
                        && (qr->data[my * qr->width + mx] & 1);
            memset(renglon + 3 * x, negro ? 0 : 255, 3);
        }
        fwrite(renglon, 1, fila, f);
    }
    free(renglon);
    fclose(f);
    QRcode_free(qr);
}
