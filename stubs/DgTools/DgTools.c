/* Stand-in for DgTools.dll (C:\DgDesktop\DgTools.dll), a native Windows library that cannot be had
 * here. It exports the two calls HelpersBrileVia's DgDllImporter makes: a keyed, reversible transform
 * of Size bytes (each byte XORed with an RC4 keystream from the salt string). Returns 1 on success. */
#include <string.h>

static void dg_transform(const unsigned char *in, unsigned char *out, int size, const char *salt)
{
    unsigned char s[256], t;
    int i, j = 0, k, len = salt ? (int)strlen(salt) : 0;
    for (i = 0; i < 256; i++) s[i] = (unsigned char)i;
    for (i = 0; i < 256; i++) {
        j = (j + s[i] + (len ? (unsigned char)salt[i % len] : 0)) & 255;
        t = s[i]; s[i] = s[j]; s[j] = t;
    }
    for (i = 0, j = 0, k = 0; k < size; k++) {
        i = (i + 1) & 255;
        j = (j + s[i]) & 255;
        t = s[i]; s[i] = s[j]; s[j] = t;
        out[k] = in[k] ^ s[(s[i] + s[j]) & 255];
    }
}

int DgEncryptBuffer(void *BufIn, void *BufOut, int Size, void *Salt)
{
    if (!BufIn || !BufOut || Size <= 0) return 0;
    dg_transform(BufIn, BufOut, Size, Salt);
    return 1;
}

int DgDecryptBuffer(void *BufIn, void *BufOut, int Size, void *Salt)
{
    return DgEncryptBuffer(BufIn, BufOut, Size, Salt);
}
