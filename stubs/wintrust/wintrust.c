/* Stand-in for wintrust.dll, the Windows trust provider: WinVerifyTrust only, as the framework's WinTrust calls it
 * (action WINTRUST_ACTION_GENERIC_VERIFY_V2, a WINTRUST_FILE_INFO naming the file). It answers from the file itself:
 * trusted (0) when the file is a PE image whose security directory holds an Authenticode signature (a
 * WIN_CERTIFICATE of type PKCS_SIGNED_DATA), TRUST_E_NOSIGNATURE when it holds none, TRUST_E_SUBJECT_FORM_UNKNOWN
 * when the file is missing or no PE image. The signer is not judged here (the caller reads it from the file).
 * Built by stubs/wintrust/wintrust.targets with gcc; Mono finds it through the dllmap of
 * IXVEVO.SupportFramework.dll.config. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t cbStruct; const uint16_t *pcwszFilePath; void *hFile; GUID *pgKnownSubject; } WINTRUST_FILE_INFO;
typedef struct {
    uint32_t cbStruct; void *pPolicyCallbackData, *pSIPClientData;
    uint32_t dwUIChoice, fdwRevocationChecks, dwUnionChoice;
    WINTRUST_FILE_INFO *pFile;
} WINTRUST_DATA;

#define TRUST_E_ACTION_UNKNOWN       0x800B0002
#define TRUST_E_SUBJECT_FORM_UNKNOWN 0x800B0003
#define TRUST_E_NOSIGNATURE          0x800B0100
static const GUID verifyV2 = { 0x00AAC56B, 0xCD44, 0x11d0, { 0x8C, 0xC2, 0x00, 0xC0, 0x4F, 0xC2, 0x95, 0xEE } };

static uint32_t le32(const uint8_t *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }

uint32_t WinVerifyTrust(void *hwnd, GUID *action, WINTRUST_DATA *data)
{
    char path[4096];
    size_t n = 0;
    uint8_t b[256], cert[8];
    FILE *f;
    uint32_t pe, dir, offset, size;
    long length;

    if (memcmp(action, &verifyV2, sizeof(GUID)) != 0)
        return TRUST_E_ACTION_UNKNOWN;
    if (data->dwUnionChoice != 1 || data->pFile == NULL || data->pFile->pcwszFilePath == NULL)
        return TRUST_E_SUBJECT_FORM_UNKNOWN;
    /* The UTF-16 Windows path as a UTF-8 path of this machine (backslashes become slashes). */
    for (const uint16_t *w = data->pFile->pcwszFilePath; *w && n < sizeof(path) - 4; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c == '\\') c = '/';
        if (c < 0x80) path[n++] = c;
        else if (c < 0x800) { path[n++] = 0xC0 | c >> 6; path[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { path[n++] = 0xE0 | c >> 12; path[n++] = 0x80 | (c >> 6 & 0x3F); path[n++] = 0x80 | (c & 0x3F); }
        else { path[n++] = 0xF0 | c >> 18; path[n++] = 0x80 | (c >> 12 & 0x3F); path[n++] = 0x80 | (c >> 6 & 0x3F); path[n++] = 0x80 | (c & 0x3F); }
    }
    path[n] = 0;

    if ((f = fopen(path, "rb")) == NULL)
        return TRUST_E_SUBJECT_FORM_UNKNOWN;
    fseek(f, 0, SEEK_END);
    length = ftell(f);
    /* DOS header -> "PE\0\0" -> optional header (PE32 or PE32+) -> data directory 4, the certificate table. */
    if (fseek(f, 0, SEEK_SET) != 0 || fread(b, 1, 64, f) != 64 || b[0] != 'M' || b[1] != 'Z'
        || fseek(f, pe = le32(b + 0x3C), SEEK_SET) != 0 || fread(b, 1, 24 + 160, f) != 24 + 160
        || memcmp(b, "PE\0\0", 4) != 0 || (b[24] != 0x0B || (b[25] != 0x01 && b[25] != 0x02))) {
        fclose(f);
        return TRUST_E_SUBJECT_FORM_UNKNOWN;
    }
    dir = 24 + (b[25] == 0x01 ? 96 : 112) + 4 * 8;
    offset = le32(b + dir);
    size = le32(b + dir + 4);
    /* WIN_CERTIFICATE: dwLength, wRevision 0x0200, wCertificateType 2 (PKCS_SIGNED_DATA), then a DER SEQUENCE. */
    if (size < 9 || (long)offset + size > length || fseek(f, offset, SEEK_SET) != 0 || fread(cert, 1, 8, f) != 8
        || le32(cert) < 9 || le32(cert) > size || cert[4] != 0x00 || cert[5] != 0x02 || cert[6] != 0x02 || cert[7] != 0x00
        || fgetc(f) != 0x30) {
        fclose(f);
        return TRUST_E_NOSIGNATURE;
    }
    fclose(f);
    return 0;
}
