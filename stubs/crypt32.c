/*
 * Stand-in for the certificate and message part of Windows' crypt32.dll, for running
 * WebICCService114's clsCert off Windows. It is not the real library: it exports only what
 * clsCert's Declares call, with parameters of the sizes they pass (Integer int32_t, Long int64_t,
 * IntPtr intptr_t, Boolean result a 4-byte int; a ByRef Structure a pointer to the layout clsCert
 * declares), and hands the cryptography to OpenSSL: PKCS#12 for PFX blobs, PKCS#7 enveloped data
 * with the cipher that the caller names, PKCS#7 signed data with the named hash and the signer's
 * certificate in it. On failure errno is the Windows error code.
 *
 * Certificate contexts are CERT_CONTEXT structures in clsCert's layout (pCertInfo stays NULL: no
 * caller reads it). They and the stores are slots of one array, which handles are checked
 * against. A memory store lives in memory. System store N is the folder that Mono's
 * X509Store(N, StoreLocation.CurrentUser) uses ($XDG_CONFIG_HOME or $HOME/.config, then
 * .mono/certs/N, with Root in Trust), one DER file a certificate under Mono's file name; a
 * certificate's private key is kept beside it in a PEM file of the same name ending in .key. The
 * folder is read when the store is opened, and every change is written to it at once.
 */
#define _GNU_SOURCE /* strcasestr */
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>
#include <openssl/pem.h>
#include <openssl/pkcs12.h>
#include <openssl/pkcs7.h>
#include <openssl/provider.h>
#include <openssl/x509v3.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_PASSWORD 86
#define ERROR_MORE_DATA 234
#define E_INVALIDARG ((int)0x80070057)
#define NTE_BAD_SIGNATURE ((int)0x80090006)
#define NTE_NO_MEMORY ((int)0x8009000E)
#define CRYPT_E_UNKNOWN_ALGO ((int)0x80091002)
#define CRYPT_E_NOT_FOUND ((int)0x80092004)
#define CRYPT_E_NO_KEY_PROPERTY ((int)0x8009200B)
#define CRYPT_E_NO_DECRYPT_CERT ((int)0x8009200C)
#define CRYPT_E_ASN1_BADTAG ((int)0x8009310B)

#define X509_ASN_ENCODING 1
#define CERT_STORE_PROV_MEMORY 2
#define CERT_FIND_SUBJECT_STR_A 0x70004
#define CERT_FIND_SUBJECT_STR_W 0x70007
#define CERT_CERT_PROP_ID 32
#define EXPORT_PRIVATE_KEYS 4

/* The structures as clsCert declares them. */
typedef struct { const char *pszObjId; int32_t cbData; uint8_t *pbData; } ALGORITHM;
typedef struct {
    int32_t dwCertEncodingType; uint8_t *pbCertEncoded; int32_t cbCertEncoded;
    void *pCertInfo, *hCertStore;
} CERT_CONTEXT;
typedef struct { int32_t cbData; uint8_t *pbData; } DATA_BLOB;
typedef struct {
    int32_t cbSize, dwMsgEncodingType; intptr_t hCryptProv; ALGORITHM ContentEncryptionAlgorithm;
    void *pvEncryptionAuxInfo; int32_t dwFlags, dwInnerContentType;
} ENCRYPT_PARA;
typedef struct {
    int32_t cbSize, dwMsgAndCertEncodingType, cCertStore; intptr_t *rghCertStore; int32_t dwFlags;
} DECRYPT_PARA;
typedef struct {
    int32_t cbSize, dwMsgEncodingType; intptr_t pSigningCert; ALGORITHM HashAlgorithm;
    void *pvHashAuxInfo; int32_t cMsgCert; intptr_t *rgpMsgCert; int32_t cMsgCrl; void *rgpMsgCrl;
    int32_t cAuthAttr; void *rgAuthAttr; int32_t cUnauthAttr; void *rgUnauthAttr;
    int32_t dwFlags, dwInnerContentType;
} SIGN_PARA;
typedef struct {
    int32_t cbSize, dwMsgAndCertEncodingType; intptr_t hCryptProv, pfnGetSignerCertificate, pvGetArg;
} VERIFY_PARA;

enum { FREE, CONTEXT, STORE, CLOSED_STORE };
typedef struct slot {
    CERT_CONTEXT pub;   /* a context as callers read it: comes first */
    int kind, refs;     /* a context counts its store's list and each caller; a store its handle
                           and its contexts */
    X509 *x509;         /* a context's certificate */
    EVP_PKEY *key;      /* and its private key, or NULL */
    struct slot *next;  /* a store's first context; a context's next one in its store */
    char *dir;          /* a system store's folder; NULL for a memory store */
} slot;

#define MAX_SLOTS 8192
static slot *slots;

/* RC4 is in OpenSSL's legacy provider; loading one provider by name unloads the default. */
__attribute__((constructor)) static void load_providers(void) {
    OSSL_PROVIDER_load(NULL, "legacy");
    OSSL_PROVIDER_load(NULL, "default");
}

static int fail(int code) {
    errno = code;
    return 0;
}

static slot *slot_new(int kind) {
    if (!slots) slots = calloc(MAX_SLOTS, sizeof(slot));
    for (int i = 0; slots && i < MAX_SLOTS; i++)
        if (slots[i].kind == FREE) {
            memset(&slots[i], 0, sizeof(slot));
            slots[i].kind = kind;
            slots[i].refs = 1;
            return &slots[i];
        }
    errno = NTE_NO_MEMORY;
    return NULL;
}

/* The slot that a handle names, if it is a live one of that kind. */
static slot *slot_of(intptr_t h, int kind) {
    slot *s = (slot *)h;
    if (slots && s >= slots && s < slots + MAX_SLOTS && ((char *)s - (char *)slots) % sizeof(slot) == 0 &&
        s->kind == kind)
        return s;
    errno = E_INVALIDARG;
    return NULL;
}

static void release(slot *s) {
    if (--s->refs > 0) return;
    if (s->kind == CONTEXT) {
        X509_free(s->x509);
        EVP_PKEY_free(s->key);
        OPENSSL_free(s->pub.pbCertEncoded);
        s->kind = FREE;
        release(s->pub.hCertStore);
    } else {
        free(s->dir);
        s->kind = FREE;
    }
}

/* Puts a certificate (and its key) into a store, in place of the same certificate there. */
static slot *add_cert(slot *store, X509 *x, EVP_PKEY *key) {
    slot *c = slot_new(CONTEXT), **p = &store->next;
    if (!c) return NULL;
    X509_up_ref(c->x509 = x);
    if ((c->key = key)) EVP_PKEY_up_ref(key);
    c->pub.dwCertEncodingType = X509_ASN_ENCODING;
    c->pub.cbCertEncoded = i2d_X509(x, &c->pub.pbCertEncoded);
    c->pub.hCertStore = store;
    store->refs++;
    while (*p)
        if (X509_cmp((*p)->x509, x) == 0) {
            slot *old = *p;
            *p = old->next;
            old->next = NULL;
            release(old);
        } else {
            p = &(*p)->next;
        }
    *p = c;
    return c;
}

/* The path of a context's file in its system store, under the name that Mono's X509Store gives
 * it: "ski-", the subject key identifier and the serial number's octets reversed; or, with no
 * such identifier, "tbp-" and the hash of the to-be-signed part with the signature's digest. */
static char *cert_file(slot *c, const char *ext) {
    unsigned char name[EVP_MAX_MD_SIZE + 320];
    unsigned n = 0;
    const ASN1_OCTET_STRING *ski = X509_get0_subject_key_id(c->x509);
    if (ski && ASN1_STRING_length(ski) <= 256) {
        const ASN1_INTEGER *sn = X509_get0_serialNumber(c->x509);
        const unsigned char *d = ASN1_STRING_get0_data(sn);
        memcpy(name, ASN1_STRING_get0_data(ski), n = ASN1_STRING_length(ski));
        for (int i = ASN1_STRING_length(sn); i > 0 && n < 300; i--) name[n++] = d[i - 1];
        if (ASN1_STRING_length(sn) && d[0] & 0x80) name[n++] = 0;   /* the sign octet of the DER integer */
    } else {
        const unsigned char *tbs = c->pub.pbCertEncoded, *end;
        long len;
        int tag, cls, md;
        ASN1_get_object(&tbs, &len, &tag, &cls, c->pub.cbCertEncoded);
        end = tbs;
        ASN1_get_object(&end, &len, &tag, &cls, c->pub.cbCertEncoded - (tbs - c->pub.pbCertEncoded));
        OBJ_find_sigid_algs(X509_get_signature_nid(c->x509), &md, NULL);
        EVP_Digest(tbs, end - tbs + len, name, &n, EVP_get_digestbynid(md), NULL);
    }
    slot *store = c->pub.hCertStore;
    char *path = malloc(strlen(store->dir) + 2 * n + 16);
    int k = sprintf(path, "%s/%s-", store->dir, ski ? "ski" : "tbp");
    for (unsigned i = 0; i < n; i++) k += sprintf(path + k, "%02X", name[i]);
    strcpy(path + k, ext);
    return path;
}

static int save(slot *c) {
    char *cer = cert_file(c, ".cer"), *key = cert_file(c, ".key");
    FILE *f = fopen(cer, "wb");
    int ok = f && fwrite(c->pub.pbCertEncoded, 1, c->pub.cbCertEncoded, f) == (size_t)c->pub.cbCertEncoded;
    if (f) fclose(f);
    unlink(key);
    if (ok && c->key) {
        int fd = open(key, O_WRONLY | O_CREAT | O_TRUNC, 0600);
        f = fd < 0 ? NULL : fdopen(fd, "w");
        ok = f && PEM_write_PrivateKey(f, c->key, NULL, NULL, 0, NULL, NULL);
        if (f) fclose(f);
    }
    free(cer);
    free(key);
    return ok || fail(ERROR_ACCESS_DENIED);
}

static void unsave(slot *c) {
    char *cer = cert_file(c, ".cer"), *key = cert_file(c, ".key");
    unlink(cer);
    unlink(key);
    free(cer);
    free(key);
}

static void load(slot *store) {
    DIR *d = opendir(store->dir);
    struct dirent *e;
    while (d && (e = readdir(d))) {
        size_t l = strlen(e->d_name);
        if (l < 5 || strcmp(e->d_name + l - 4, ".cer") != 0) continue;
        char *path = malloc(strlen(store->dir) + l + 2);
        sprintf(path, "%s/%s", store->dir, e->d_name);
        FILE *f = fopen(path, "rb");
        X509 *x = f ? d2i_X509_fp(f, NULL) : NULL;
        if (f) fclose(f);
        strcpy(path + strlen(path) - 4, ".key");
        f = fopen(path, "r");
        EVP_PKEY *key = f ? PEM_read_PrivateKey(f, NULL, NULL, NULL) : NULL;
        if (f) fclose(f);
        if (x) add_cert(store, x, key);
        X509_free(x);
        EVP_PKEY_free(key);
        free(path);
    }
    if (d) closedir(d);
}

static char *store_dir(const char *name) {
    const char *xdg = getenv("XDG_CONFIG_HOME"), *home = getenv("HOME");
    int own = xdg && *xdg;
    char *dir = malloc((own ? strlen(xdg) : home ? strlen(home) : 0) + strlen(name) + 32);
    sprintf(dir, "%s%s/.mono/certs/%s", own ? xdg : home ? home : "", own ? "" : "/.config",
            strcmp(name, "Root") ? name : "Trust");
    return dir;
}

/* Text that clsCert passes as the address of a String: UTF-16 up to a 0, turned into UTF-8. */
static char *utf8(const uint16_t *w) {
    size_t n = 0;
    while (w && w[n]) n++;
    char *s = malloc(3 * n + 1), *o = s;
    for (size_t i = 0; i < n; i++) {
        unsigned c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) *o++ = c;
        else if (c < 0x800) *o++ = 0xC0 | c >> 6;
        else if (c < 0x10000) *o++ = 0xE0 | c >> 12;
        else *o++ = 0xF0 | c >> 18, *o++ = 0x80 | (c >> 12 & 0x3F);
        if (c >= 0x800) *o++ = 0x80 | (c >> 6 & 0x3F);
        if (c >= 0x80) *o++ = 0x80 | (c & 0x3F);
    }
    *o = 0;
    return s;
}

/* Hands out bytes as Windows does: the size alone when pb is NULL, ERROR_MORE_DATA when *pcb is
 * too small. */
static int give(const void *src, long n, uint8_t *pb, int32_t *pcb) {
    int32_t room = *pcb;
    *pcb = n;
    if (!pb) return 1;
    if (room < n) return fail(ERROR_MORE_DATA);
    memcpy(pb, src, n);
    return 1;
}

static int give_bio(BIO *b, uint8_t *pb, int32_t *pcb) {
    char *data;
    long n = BIO_get_mem_data(b, &data);
    return give(data, n, pb, pcb);
}

static int give_p7(PKCS7 *p7, uint8_t *pb, int32_t *pcb) {
    unsigned char *der = NULL;
    int n = i2d_PKCS7(p7, &der), ok = n > 0 && give(der, n, pb, pcb);
    OPENSSL_free(der);
    return ok;
}

static int subject_has(X509 *x, const char *text) {
    X509_NAME *name = X509_get_subject_name(x);
    int found = 0;
    for (int i = 0; !found && i < X509_NAME_entry_count(name); i++) {
        unsigned char *value;
        if (ASN1_STRING_to_UTF8(&value, X509_NAME_ENTRY_get_data(X509_NAME_get_entry(name, i))) < 0) continue;
        found = strcasestr((char *)value, text) != NULL;
        OPENSSL_free(value);
    }
    return found;
}

static PKCS12 *pfx_of(const DATA_BLOB *b) {
    const unsigned char *p = b->pbData;
    PKCS12 *p12 = p && b->cbData > 0 ? d2i_PKCS12(NULL, &p, b->cbData) : NULL;
    if (!p12) errno = CRYPT_E_ASN1_BADTAG;
    return p12;
}

/* The PFX's MAC under the password; an empty password is tried as none too. */
static int mac_ok(PKCS12 *p12, const char *pass) {
    return PKCS12_verify_mac(p12, pass, -1) || (!*pass && PKCS12_verify_mac(p12, NULL, 0)) ||
           fail(ERROR_INVALID_PASSWORD);
}

intptr_t CertOpenSystemStoreA(intptr_t hProv, const char *szSubsystemProtocol) {
    slot *s = slot_new(STORE);
    if (!s) return 0;
    s->dir = store_dir(szSubsystemProtocol);
    for (char *p = s->dir + 1; *p; p++)
        if (*p == '/') *p = 0, mkdir(s->dir, 0700), *p = '/';
    mkdir(s->dir, 0700);
    load(s);
    return (intptr_t)s;
}

/* Only the memory store provider, the one clsCert opens. */
intptr_t CertOpenStore(intptr_t lpszStoreProvider, int32_t dwEncodingType, intptr_t hCryptProv,
                       int32_t dwFlags, intptr_t pvPara) {
    if (lpszStoreProvider != CERT_STORE_PROV_MEMORY) return fail(E_INVALIDARG);
    return (intptr_t)slot_new(STORE);
}

int64_t CertCloseStore(intptr_t hCertStore, int32_t dwFlags) {
    slot *s = slot_of(hCertStore, STORE);
    if (!s) return 0;
    while (s->next) {
        slot *c = s->next;
        s->next = c->next;
        c->next = NULL;
        release(c);
    }
    s->kind = CLOSED_STORE;
    release(s);
    return 1;
}

/* Deletes a current user's system store, named by UTF-16 text, with all its files. */
int CertUnregisterSystemStore(intptr_t pvSystemStore, int32_t dwFlags) {
    char *name = utf8((const uint16_t *)pvSystemStore), *dir = store_dir(name);
    DIR *d = opendir(dir);
    struct dirent *e;
    int ok = d != NULL;
    while (d && (e = readdir(d))) {
        if (strcmp(e->d_name, ".") == 0 || strcmp(e->d_name, "..") == 0) continue;
        char *path = malloc(strlen(dir) + strlen(e->d_name) + 2);
        sprintf(path, "%s/%s", dir, e->d_name);
        unlink(path);
        free(path);
    }
    if (d) closedir(d);
    ok = ok && rmdir(dir) == 0;
    free(name);
    free(dir);
    return ok || fail(ERROR_FILE_NOT_FOUND);
}

/* Finds by subject text (a case-blind part of one of its values), the find type clsCert uses;
 * clsCert names the wide-text type but passes ANSI text, which is what is read. */
intptr_t CertFindCertificateInStore(intptr_t hCertStore, int32_t dwCertEncodingType, int32_t dwFindFlags,
                                    int32_t dwFindType, const char *pvFindPara, intptr_t pPrevCertContext) {
    slot *s = slot_of(hCertStore, STORE), *prev = pPrevCertContext ? slot_of(pPrevCertContext, CONTEXT) : NULL;
    if (!s || (pPrevCertContext && !prev)) return 0;
    if (dwFindType != CERT_FIND_SUBJECT_STR_A && dwFindType != CERT_FIND_SUBJECT_STR_W) return fail(E_INVALIDARG);
    slot *c = prev ? prev->next : s->next;
    if (prev) release(prev);
    for (; c; c = c->next)
        if (subject_has(c->x509, pvFindPara)) {
            c->refs++;
            return (intptr_t)c;
        }
    return fail(CRYPT_E_NOT_FOUND);
}

int64_t CertFreeCertificateContext(intptr_t pCertContext) {
    slot *c = pCertContext ? slot_of(pCertContext, CONTEXT) : NULL;
    if (c) release(c);
    return 1;
}

intptr_t CertDuplicateCertificateContext(intptr_t pCertContext) {
    slot *c = slot_of(pCertContext, CONTEXT);
    if (c) c->refs++;
    return (intptr_t)c;
}

/* Always adds in place of the same certificate (CERT_STORE_ADD_REPLACE_EXISTING, which clsCert
 * passes); the key comes along. */
int CertAddCertificateContextToStore(intptr_t hCertStore, intptr_t pCertContext, int32_t dwAddDisposition,
                                     intptr_t ppStoreContext) {
    slot *s = slot_of(hCertStore, STORE), *c = slot_of(pCertContext, CONTEXT), *added;
    if (!s || !c || !(added = add_cert(s, c->x509, c->key))) return 0;
    if (ppStoreContext) {
        added->refs++;
        *(slot **)ppStoreContext = added;
    }
    return !s->dir || save(added);
}

/* Takes the context out of its store, and frees it. */
int CertDeleteCertificateFromStore(intptr_t pCertContext) {
    slot *c = slot_of(pCertContext, CONTEXT);
    if (!c) return 0;
    slot *s = c->pub.hCertStore;
    for (slot **p = &s->next; *p; p = &(*p)->next)
        if (*p == c) {
            *p = c->next;
            c->next = NULL;
            release(c);
            break;
        }
    if (s->dir) unsave(c);
    release(c);
    return 1;
}

/* A serialized element is Windows' property record (property id, 1, length, data) holding the
 * certificate's DER under CERT_CERT_PROP_ID. */
int64_t CertSerializeCertificateStoreElement(int64_t pCertContext, int64_t dwFlags, uint8_t *pbElement,
                                             int64_t *pcbElement) {
    slot *c = slot_of(pCertContext, CONTEXT);
    if (!c) return 0;
    uint32_t head[3] = {CERT_CERT_PROP_ID, 1, c->pub.cbCertEncoded};
    uint8_t *e = malloc(sizeof head + head[2]);
    memcpy(e, head, sizeof head);
    memcpy(e + sizeof head, c->pub.pbCertEncoded, head[2]);
    int32_t cb = *pcbElement;
    int ok = give(e, sizeof head + head[2], pbElement, &cb);
    *pcbElement = cb;
    free(e);
    return ok;
}

/* Adds the certificate of a serialized element; clsCert asks for neither its type nor its context. */
int CertAddSerializedElementToStore(intptr_t hCertStore, const uint8_t *pbElement, int32_t cbElement,
                                    int32_t dwAddDisposition, int32_t dwFlags, int32_t dwContextTypeFlags,
                                    intptr_t pdwContextType, intptr_t ppvContext) {
    slot *s = slot_of(hCertStore, STORE);
    uint32_t head[3];
    if (!s) return 0;
    for (int32_t at = 0; at + (int32_t)sizeof head <= cbElement; at += sizeof head + head[2]) {
        memcpy(head, pbElement + at, sizeof head);
        if (head[2] > (uint32_t)(cbElement - at - sizeof head)) break;
        if (head[0] != CERT_CERT_PROP_ID) continue;
        const unsigned char *p = pbElement + at + sizeof head;
        X509 *x = d2i_X509(NULL, &p, head[2]);
        slot *c = x ? add_cert(s, x, NULL) : NULL;
        X509_free(x);
        if (!x) break;
        return c && (!s->dir || save(c));
    }
    return fail(CRYPT_E_ASN1_BADTAG);
}

int64_t CryptEncryptMessage(const ENCRYPT_PARA *para, int32_t cRecipientCert, intptr_t *rgpRecipientCert,
                            const uint8_t *pbToBeEncrypted, int32_t cbToBeEncrypted,
                            uint8_t *pbEncryptedBlob, int32_t *pcbEncryptedBlob) {
    const EVP_CIPHER *cipher = EVP_get_cipherbynid(OBJ_txt2nid(para->ContentEncryptionAlgorithm.pszObjId));
    STACK_OF(X509) *to = sk_X509_new_null();
    int ok = cipher ? 1 : fail(CRYPT_E_UNKNOWN_ALGO);
    for (int i = 0; ok && i < cRecipientCert; i++) {
        slot *c = slot_of(rgpRecipientCert[i], CONTEXT);
        ok = c && sk_X509_push(to, c->x509);
    }
    BIO *in = BIO_new_mem_buf(pbToBeEncrypted, cbToBeEncrypted);
    PKCS7 *p7 = ok ? PKCS7_encrypt(to, in, cipher, PKCS7_BINARY) : NULL;
    ok = ok && (p7 ? give_p7(p7, pbEncryptedBlob, pcbEncryptedBlob) : fail(E_INVALIDARG));
    PKCS7_free(p7);
    BIO_free(in);
    sk_X509_free(to);
    return ok;
}

/* Decrypts with the first certificate of the given stores that has its key and is a recipient. */
int64_t CryptDecryptMessage(const DECRYPT_PARA *para, const uint8_t *pbEncryptedBlob, int32_t cbEncryptedBlob,
                            uint8_t *pbDecrypted, int32_t *pcbDecrypted, intptr_t ppXchgCert) {
    const unsigned char *p = pbEncryptedBlob;
    PKCS7 *p7 = d2i_PKCS7(NULL, &p, cbEncryptedBlob);
    int ok = -1;
    if (!p7) return fail(CRYPT_E_ASN1_BADTAG);
    for (int i = 0; ok < 0 && i < para->cCertStore; i++) {
        slot *s = slot_of(para->rghCertStore[i], STORE);
        for (slot *c = s ? s->next : NULL; ok < 0 && c; c = c->next) {
            BIO *out = BIO_new(BIO_s_mem());
            if (c->key && PKCS7_decrypt(p7, c->key, c->x509, out, PKCS7_BINARY))
                ok = give_bio(out, pbDecrypted, pcbDecrypted);
            BIO_free(out);
        }
    }
    PKCS7_free(p7);
    return ok < 0 ? fail(CRYPT_E_NO_DECRYPT_CERT) : ok;
}

/* The message holds the one piece of data that rgpbToBeSigned is, and the certificates of
 * rgpMsgCert; no authenticated attributes are put in (clsCert passes none). */
int64_t CryptSignMessage(const SIGN_PARA *para, int32_t fDetachedSignature, int32_t cToBeSigned,
                         const uint8_t *rgpbToBeSigned, int32_t rgcbToBeSigned,
                         uint8_t *pbSignedBlob, int32_t *pcbSignedBlob) {
    slot *c = slot_of(para->pSigningCert, CONTEXT);
    const EVP_MD *md = EVP_get_digestbynid(OBJ_txt2nid(para->HashAlgorithm.pszObjId));
    int flags = PKCS7_BINARY | PKCS7_NOATTR | PKCS7_NOCERTS | (fDetachedSignature ? PKCS7_DETACHED : 0);
    if (!c) return 0;
    if (!c->key) return fail(CRYPT_E_NO_KEY_PROPERTY);
    if (!md) return fail(CRYPT_E_UNKNOWN_ALGO);
    BIO *in = BIO_new_mem_buf(cToBeSigned ? rgpbToBeSigned : (const uint8_t *)"", cToBeSigned ? rgcbToBeSigned : 0);
    PKCS7 *p7 = PKCS7_sign(NULL, NULL, NULL, NULL, flags | PKCS7_PARTIAL);
    int ok = p7 && PKCS7_sign_add_signer(p7, c->x509, c->key, md, flags);
    for (int i = 0; ok && i < para->cMsgCert; i++) {
        slot *m = slot_of(para->rgpMsgCert[i], CONTEXT);
        ok = m && PKCS7_add_certificate(p7, m->x509);
    }
    ok = ok && PKCS7_final(p7, in, flags) ? give_p7(p7, pbSignedBlob, pcbSignedBlob) : fail(NTE_BAD_SIGNATURE);
    PKCS7_free(p7);
    BIO_free(in);
    return ok;
}

/* Checks each signature with the certificate that the message carries (not its chain) and
 * gives the content. */
int64_t CryptVerifyMessageSignature(const VERIFY_PARA *para, int32_t dwSignerIndex, const uint8_t *pbSignedBlob,
                                    int32_t cbSignedBlob, uint8_t *pbDecoded, int32_t *pcbDecoded,
                                    intptr_t ppSignerCert) {
    const unsigned char *p = pbSignedBlob;
    PKCS7 *p7 = d2i_PKCS7(NULL, &p, cbSignedBlob);
    BIO *out = BIO_new(BIO_s_mem());
    int ok = !p7 ? fail(CRYPT_E_ASN1_BADTAG)
             : PKCS7_verify(p7, NULL, NULL, NULL, out, PKCS7_NOVERIFY | PKCS7_BINARY)
                 ? give_bio(out, pbDecoded, pcbDecoded)
                 : fail(NTE_BAD_SIGNATURE);
    BIO_free(out);
    PKCS7_free(p7);
    return ok;
}

int64_t PFXIsPFXBlob(DATA_BLOB *pPfx) {
    PKCS12 *p12 = pfx_of(pPfx);
    PKCS12_free(p12);
    return p12 != NULL;
}

int64_t PFXVerifyPassword(DATA_BLOB *pPfx, int64_t szPassword, int32_t dwFlags) {
    PKCS12 *p12 = pfx_of(pPfx);
    char *pass = utf8((const uint16_t *)(intptr_t)szPassword);
    int ok = p12 && mac_ok(p12, pass);
    PKCS12_free(p12);
    free(pass);
    return ok;
}

/* A memory store with the PFX's certificates, the first with its private key. */
intptr_t PFXImportCertStore(DATA_BLOB *pPfx, intptr_t szPassword, intptr_t dwFlags) {
    PKCS12 *p12 = pfx_of(pPfx);
    char *pass = utf8((const uint16_t *)szPassword);
    EVP_PKEY *key = NULL;
    X509 *cert = NULL;
    STACK_OF(X509) *ca = NULL;
    slot *s = NULL;
    if (!p12 || !mac_ok(p12, pass)) {
    } else if (!PKCS12_parse(p12, pass, &key, &cert, &ca)) {
        errno = CRYPT_E_ASN1_BADTAG;
    } else if ((s = slot_new(STORE))) {
        if (cert) add_cert(s, cert, key);
        for (int i = 0; i < sk_X509_num(ca); i++) add_cert(s, sk_X509_value(ca, i), NULL);
    }
    EVP_PKEY_free(key);
    X509_free(cert);
    sk_X509_pop_free(ca, X509_free);
    PKCS12_free(p12);
    free(pass);
    return (intptr_t)s;
}

/* A PFX of the store's certificates under 3DES, with the key of the first that has one. */
int64_t PFXExportCertStoreEx(intptr_t hStore, DATA_BLOB *pPFX, int64_t szPassword, intptr_t pvPara,
                             int32_t dwFlags) {
    slot *s = slot_of(hStore, STORE), *with_key = NULL;
    if (!s) return 0;
    STACK_OF(X509) *others = sk_X509_new_null();
    for (slot *c = s->next; c; c = c->next)
        if (!with_key && c->key && (dwFlags & EXPORT_PRIVATE_KEYS)) with_key = c;
        else sk_X509_push(others, c->x509);
    char *pass = utf8((const uint16_t *)(intptr_t)szPassword);
    int nid = NID_pbe_WithSHA1And3_Key_TripleDES_CBC;
    PKCS12 *p12 = PKCS12_create(pass, NULL, with_key ? with_key->key : NULL, with_key ? with_key->x509 : NULL,
                                others, nid, nid, 0, 0, 0);
    unsigned char *der = NULL;
    int n = p12 ? i2d_PKCS12(p12, &der) : -1;
    int ok = n > 0 ? give(der, n, pPFX->pbData, &pPFX->cbData) : fail(CRYPT_E_NOT_FOUND);
    OPENSSL_free(der);
    PKCS12_free(p12);
    free(pass);
    sk_X509_free(others);
    return ok;
}
