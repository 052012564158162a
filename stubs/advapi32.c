/*
 * Stand-in for the key-container part of Windows' advapi32.dll, for running WebICCService114's
 * clsCert off Windows. It is not the real library: it exports only what clsCert's Declares call,
 * with parameters of the sizes they pass (Integer int32_t, IntPtr intptr_t, Boolean result a
 * 4-byte int). Key containers are names kept in memory (one kind of provider, and no difference
 * between machine and user key sets); they hold no keys, since clsCert uses them only around
 * EncryptMessage and VerifyMessage. On failure errno is the Windows error code.
 */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define CRYPT_NEWKEYSET 8
#define CRYPT_DELETEKEYSET 16
#define NTE_BAD_UID ((int)0x80090001)
#define NTE_NO_MEMORY ((int)0x8009000E)
#define NTE_EXISTS ((int)0x8009000F)
#define NTE_BAD_KEYSET ((int)0x80090016)

#define MAX_CONTAINERS 64
#define MAX_HANDLES 256

static char *containers[MAX_CONTAINERS];
/* Provider handles: small numbers that are never reused (clsCert may release one twice); 0 marks
 * a free slot. */
static intptr_t handles[MAX_HANDLES];
static intptr_t next_handle = 0x100;

static int fail(int code) {
    errno = code;
    return 0;
}

static int find(const char *name) {
    for (int i = 0; i < MAX_CONTAINERS; i++)
        if (containers[i] && strcmp(containers[i], name) == 0) return i;
    return -1;
}

/* Opens the container (the default one when pszContainer is NULL); CRYPT_NEWKEYSET creates it
 * first and CRYPT_DELETEKEYSET deletes it, leaving *phProv as it was. */
int CryptAcquireContextA(intptr_t *phProv, const char *pszContainer, const char *pszProvider,
                         int32_t dwProvType, int32_t dwFlags) {
    const char *name = pszContainer ? pszContainer : "";
    int i = find(name);
    if (dwFlags & CRYPT_DELETEKEYSET) {
        if (i < 0) return fail(NTE_BAD_KEYSET);
        free(containers[i]);
        containers[i] = NULL;
        return 1;
    }
    if (dwFlags & CRYPT_NEWKEYSET) {
        if (i >= 0) return fail(NTE_EXISTS);
        for (i = 0; i < MAX_CONTAINERS && containers[i]; i++) {}
        if (i == MAX_CONTAINERS) return fail(NTE_NO_MEMORY);
        containers[i] = strdup(name);
    } else if (i < 0) {
        return fail(NTE_BAD_KEYSET);
    }
    for (int h = 0; h < MAX_HANDLES; h++)
        if (!handles[h]) {
            *phProv = handles[h] = next_handle++;
            return 1;
        }
    return fail(NTE_NO_MEMORY);
}

int CryptReleaseContext(intptr_t *phProv, int32_t dwFlags) {
    for (int h = 0; h < MAX_HANDLES; h++)
        if (*phProv && handles[h] == *phProv) {
            handles[h] = 0;
            return 1;
        }
    return fail(NTE_BAD_UID);
}
