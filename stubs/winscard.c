/*
 * Stand-in for winscard.dll (PC/SC) with one virtual reader and a virtual card, for running
 * WebICCService114 where there is no card reader. It is not the real library: it exports only
 * what modICCWinCard's Declares call, with parameters of the sizes they pass (Integer int32_t,
 * Long int64_t, IntPtr intptr_t, UInteger uint32_t), and answers the APDUs that ICCCard sends.
 *
 * The card is the text file that WINSCARD_CARD names; while it is unset or missing, the reader
 * is empty. The file is read when a connection is made, and every change the card makes is
 * written back at once. Its lines:
 *   KEY <hex>      the card's key, from which the TAC is computed
 *   SEQ <n>        the TAC sequence number, counted up per TAC
 *   TRIES <n>      PIN tries left (3 after a right PIN; 0 blocks the card)
 *   PINPAD <digits> what is typed on the reader's PIN pad
 *   EF <id>        an elementary file of the application, followed by its records:
 *   REC <hex>      one record, numbered from 1 in order of appearance
 * The PIN is record 1 of EF 00C2 (padded with F to 8 bytes); a TAC and a write to EF 00C2 need
 * it verified since the card was powered or reset. The TAC is a keyed 64-bit hash
 * (FNV-1a over key, sequence number and data), not a bank's cryptography.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define S_OK 0
#define E_INVALID_HANDLE ((int32_t)0x80100003)
#define E_NO_MEMORY ((int32_t)0x80100006)
#define E_INSUFFICIENT_BUFFER ((int32_t)0x80100008)
#define E_UNKNOWN_READER ((int32_t)0x80100009)
#define E_NO_SMARTCARD ((int32_t)0x8010000C)
#define W_UNPOWERED_CARD ((int32_t)0x80100067)
#define W_REMOVED_CARD ((int32_t)0x80100069)

#define READER "WebICC Virtual Reader 0"
#define MAX_EF 8
#define MAX_REC 32
#define MAX_TAC_REC 15
#define MAX_CONTEXTS 16
#define MAX_HANDLES 1024

typedef struct { int len; uint8_t data[255]; } rec_t;
typedef struct { unsigned id; int nrec; rec_t rec[MAX_REC]; } ef_t;

static struct {
    char path[1024];       /* the card file this state belongs to */
    uint8_t key[32]; int keylen;
    unsigned long seq;
    int tries;
    char pinpad[32];
    int nef; ef_t ef[MAX_EF];
    int powered, verified, app_selected;
    ef_t *current;
} card;

static const uint8_t ATR[] = {0x3B, 0x02, 0x14, 0x50};
static const uint8_t AID[] = {0xA0, 0x00, 0x00, 0x01, 0x72, 0x95, 0x00, 0x01};

/* Contexts and card handles: numbers that are never reused; 0 marks a free slot. */
static int32_t contexts[MAX_CONTEXTS];
static struct { int32_t handle, context; } cards[MAX_HANDLES];
static int32_t next_id = 0x100;

static const char *card_path(void) {
    const char *p = getenv("WINSCARD_CARD");
    return p && *p ? p : NULL;
}

static void unpower(void) {
    card.powered = card.verified = card.app_selected = 0;
    card.current = NULL;
}

/* Forgets the power-up state when the card is gone or another card file is named. */
static int card_present(void) {
    const char *p = card_path();
    int in = p && access(p, R_OK) == 0;
    if (!in || strcmp(p, card.path) != 0) unpower();
    return in;
}

static int hex_to_bytes(const char *s, uint8_t *out, int max) {
    int n = 0;
    while (s[0] && s[1] && n < max && s[0] != '\n' && s[0] != '\r') {
        unsigned v;
        if (sscanf(s, "%2x", &v) != 1) break;
        out[n++] = (uint8_t)v;
        s += 2;
    }
    return n;
}

static void put_hex(FILE *f, const uint8_t *b, int n) {
    for (int i = 0; i < n; i++) fprintf(f, "%02X", b[i]);
}

static int load_card(void) {
    const char *p = card_path();
    FILE *f = p ? fopen(p, "r") : NULL;
    char line[1024];
    if (!f) return 0;
    if (strcmp(p, card.path) != 0) {
        memset(&card, 0, sizeof card);
        snprintf(card.path, sizeof card.path, "%s", p);
    }
    unsigned cur_id = card.current ? card.current->id : 0xFFFFFFFF;
    card.nef = 0; card.keylen = 0; card.seq = 0; card.tries = 3; card.pinpad[0] = 0;
    card.current = NULL;
    ef_t *ef = NULL;
    while (fgets(line, sizeof line, f)) {
        if (!strncmp(line, "KEY ", 4)) card.keylen = hex_to_bytes(line + 4, card.key, sizeof card.key);
        else if (!strncmp(line, "SEQ ", 4)) card.seq = strtoul(line + 4, NULL, 10);
        else if (!strncmp(line, "TRIES ", 6)) card.tries = atoi(line + 6);
        else if (!strncmp(line, "PINPAD ", 7)) sscanf(line + 7, "%31s", card.pinpad);
        else if (!strncmp(line, "EF ", 3) && card.nef < MAX_EF) {
            ef = &card.ef[card.nef++];
            ef->id = (unsigned)strtoul(line + 3, NULL, 16);
            ef->nrec = 0;
            if (ef->id == cur_id) card.current = ef;
        } else if (!strncmp(line, "REC", 3) && ef && ef->nrec < MAX_REC) {
            rec_t *r = &ef->rec[ef->nrec++];
            r->len = line[3] == ' ' ? hex_to_bytes(line + 4, r->data, sizeof r->data) : 0;
        }
    }
    fclose(f);
    return 1;
}

static void save_card(void) {
    FILE *f = fopen(card.path, "w");
    if (!f) return;
    fprintf(f, "# Virtual card of stubs/winscard.c; its top comment tells the format.\nKEY ");
    put_hex(f, card.key, card.keylen);
    fprintf(f, "\nSEQ %lu\nTRIES %d\nPINPAD %s\n", card.seq, card.tries, card.pinpad);
    for (int i = 0; i < card.nef; i++) {
        fprintf(f, "EF %04X\n", card.ef[i].id);
        for (int j = 0; j < card.ef[i].nrec; j++) {
            fprintf(f, "REC ");
            put_hex(f, card.ef[i].rec[j].data, card.ef[i].rec[j].len);
            fprintf(f, "\n");
        }
    }
    fclose(f);
}

static ef_t *find_ef(unsigned id) {
    for (int i = 0; i < card.nef; i++)
        if (card.ef[i].id == id) return &card.ef[i];
    return NULL;
}

static uint64_t fnv(uint64_t h, const uint8_t *b, int n) {
    for (int i = 0; i < n; i++) { h ^= b[i]; h *= 0x100000001B3ULL; }
    return h;
}

/* Checks a PIN block of 8 bytes against record 1 of EF 00C2 and counts the tries. */
static int verify(const uint8_t *pin, uint8_t *sw) {
    ef_t *ef = find_ef(0x00C2);
    if (!ef || ef->nrec < 1) { sw[0] = 0x6A; sw[1] = 0x88; return 2; }
    if (card.tries <= 0) { sw[0] = 0x66; sw[1] = 0x20; return 2; }
    if (ef->rec[0].len == 8 && memcmp(ef->rec[0].data, pin, 8) == 0) {
        card.tries = 3;
        card.verified = 1;
        sw[0] = 0x90; sw[1] = 0x00;
    } else {
        card.tries--;
        card.verified = 0;
        sw[0] = 0x63; sw[1] = (uint8_t)(0xC0 | card.tries);
    }
    save_card();
    return 2;
}

/* Appends a record as [rec no][length][data] to out; returns the new length. */
static int put_record(uint8_t *out, int n, int no, const rec_t *r) {
    out[n++] = (uint8_t)no;
    out[n++] = (uint8_t)r->len;
    memcpy(out + n, r->data, r->len);
    return n + r->len;
}

/* Runs one APDU; the answer (data and status word) goes to out, its length is returned. */
static int apdu(const uint8_t *c, int n, uint8_t *out) {
    int lc = n > 5 ? c[4] : 0;
    const uint8_t *data = c + 5;
    int len = 0;
    uint8_t *sw = out;
#define SW(a, b) do { sw = out + len; sw[0] = (a); sw[1] = (b); return len + 2; } while (0)
    if (n < 4) SW(0x67, 0x00);
    if (c[0] != 0x00 && c[0] != 0x80) SW(0x6E, 0x00);
    if (n > 5 && n != 5 + lc && n != 6 + lc) SW(0x67, 0x00);
    switch (c[1]) {
    case 0xA4: /* SELECT: the application by name, or an EF of it by id */
        if (c[2] == 0x04 && lc == 8 && memcmp(data, AID, 8) == 0) {
            card.app_selected = 1;
            card.current = NULL;
            SW(0x90, 0x00);
        }
        if (c[2] == 0x02 && lc == 2 && card.app_selected) {
            ef_t *ef = find_ef((unsigned)(data[0] << 8 | data[1]));
            if (ef) { card.current = ef; SW(0x90, 0x00); }
        }
        SW(0x6A, 0x82);
    case 0xB2: { /* READ RECORD: P2 04 record P1, P2 05 all records from P1 on */
        if (!card.current) SW(0x69, 0x86);
        int first = c[2], last = c[3] == 0x05 ? card.current->nrec : c[2];
        if (first < 1 || first > card.current->nrec || (c[3] != 0x04 && c[3] != 0x05)) SW(0x6A, 0x83);
        for (int i = first; i <= last; i++) len = put_record(out, len, i, &card.current->rec[i - 1]);
        SW(0x90, 0x00);
    }
    case 0xD2: { /* UPDATE RECORD: P2 04 record P1 */
        if (!card.current) SW(0x69, 0x86);
        if (c[2] < 1 || c[2] > card.current->nrec || c[3] != 0x04) SW(0x6A, 0x83);
        if (card.current->id == 0x00C2 && !card.verified) SW(0x69, 0x82);
        card.current->rec[c[2] - 1].len = lc;
        memcpy(card.current->rec[c[2] - 1].data, data, lc);
        save_card();
        SW(0x90, 0x00);
    }
    case 0x20: { /* VERIFY: a PIN block, or the PIN pad (no data, or the F0 placeholder) */
        static const uint8_t pad_mark[8] = {0xF0, 0xF0, 0xF0, 0xF0, 0xF0, 0xF0, 0xF0, 0xF0};
        uint8_t pin[8];
        if (n == 4 || (lc == 8 && memcmp(data, pad_mark, 8) == 0)) {
            char digits[17];
            if (!card.pinpad[0]) SW(0x64, 0x00);
            snprintf(digits, sizeof digits, "%-16.16s", card.pinpad);
            for (int i = 0; i < 16; i++) if (digits[i] == ' ') digits[i] = 'F';
            hex_to_bytes(digits, pin, 8);
        } else if (lc == 8) {
            memcpy(pin, data, 8);
        } else SW(0x67, 0x00);
        return verify(pin, out);
    }
    case 0x86: { /* a random number of Le bytes */
        int le = n == 5 ? c[4] : 0;
        FILE *r = fopen("/dev/urandom", "rb");
        if (le == 0 || !r) { if (r) fclose(r); SW(0x67, 0x00); }
        len = (int)fread(out, 1, le, r);
        fclose(r);
        SW(0x90, 0x00);
    }
    case 0x82: /* terminal authentication with an 8-byte code */
        if (lc != 8) SW(0x67, 0x00);
        SW(0x90, 0x00);
    case 0xE2: { /* TAC: sign the data and keep it as a record of EF 1080 */
        ef_t *ef = find_ef(0x1080);
        uint8_t seq[9], tac[8];
        if (c[2] != 0x10 || c[3] != 0x80 || !ef) SW(0x6A, 0x82);
        if (!card.verified) SW(0x69, 0x82);
        if (lc == 0 || lc > 255 - 20) SW(0x67, 0x00);
        snprintf((char *)seq, sizeof seq, "%08lu", (card.seq + 1) % 100000000UL);
        uint64_t h = fnv(0xCBF29CE484222325ULL, card.key, card.keylen);
        h = fnv(fnv(h, seq, 8), data, lc);
        for (int i = 0; i < 8; i++) tac[i] = (uint8_t)(h >> (56 - 8 * i));
        card.seq++;
        if (ef->nrec == MAX_TAC_REC) memmove(ef->rec, ef->rec + 1, sizeof(rec_t) * --ef->nrec);
        rec_t *r = &ef->rec[ef->nrec++];
        r->len = 0;
        r->data[r->len++] = 8;
        memcpy(r->data + r->len, seq, 8); r->len += 8;
        r->data[r->len++] = (uint8_t)lc;
        memcpy(r->data + r->len, data, lc); r->len += lc;
        r->data[r->len++] = 0; r->data[r->len++] = 8;
        memcpy(r->data + r->len, tac, 8); r->len += 8;
        save_card();
        out[len++] = 8;
        memcpy(out + len, seq, 8); len += 8;
        out[len++] = 0; out[len++] = 8;
        memcpy(out + len, tac, 8); len += 8;
        SW(0x90, 0x00);
    }
    }
    SW(0x6D, 0x00);
#undef SW
}

static int context_slot(int32_t h) {
    for (int i = 0; h && i < MAX_CONTEXTS; i++) if (contexts[i] == h) return i;
    return -1;
}

static int card_slot(int32_t h) {
    for (int i = 0; h && i < MAX_HANDLES; i++) if (cards[i].handle == h) return i;
    return -1;
}

int32_t SCardEstablishContext(uint32_t scope, intptr_t r1, intptr_t r2, intptr_t *ctx) {
    for (int i = 0; i < MAX_CONTEXTS; i++)
        if (!contexts[i]) { contexts[i] = next_id++; *ctx = contexts[i]; return S_OK; }
    return E_NO_MEMORY;
}

int32_t SCardListReadersA(intptr_t ctx, const char *groups, char *readers, intptr_t *len) {
    intptr_t need = sizeof READER + 1;
    if (context_slot((int32_t)ctx) < 0) return E_INVALID_HANDLE;
    if (readers && *len < need) return E_INSUFFICIENT_BUFFER;
    if (readers) { memcpy(readers, READER, sizeof READER); readers[sizeof READER] = 0; }
    *len = need;
    return S_OK;
}

int32_t SCardConnectA(int32_t ctx, const char *reader, intptr_t share, intptr_t protocols,
                      intptr_t *hcard, intptr_t *active) {
    int slot = -1;
    if (context_slot(ctx) < 0) return E_INVALID_HANDLE;
    if (!reader || strcmp(reader, READER) != 0) return E_UNKNOWN_READER;
    if (share != 3) {
        if (!card_present() || !load_card()) return E_NO_SMARTCARD;
        card.powered = 1;
    } else if (card_present()) {
        load_card();
    }
    for (int i = 0; i < MAX_HANDLES && slot < 0; i++) if (!cards[i].handle) slot = i;
    if (slot < 0) return E_NO_MEMORY;
    cards[slot].handle = next_id++;
    cards[slot].context = ctx;
    *hcard = cards[slot].handle;
    *active = share == 3 ? 0 : 2;
    return S_OK;
}

int32_t SCardStatusA(int32_t hcard, char *name, intptr_t *namelen, intptr_t *state,
                     intptr_t *protocol, uint8_t *atr, intptr_t *atrlen) {
    if (card_slot(hcard) < 0) return E_INVALID_HANDLE;
    int in = card_present();
    if (name && *namelen >= (intptr_t)sizeof READER) memcpy(name, READER, sizeof READER);
    *namelen = sizeof READER;
    *state = !in ? 1 : card.powered ? 6 : 3;
    *protocol = card.powered ? 2 : 0;
    if (atr && *atrlen >= (intptr_t)sizeof ATR && card.powered) memcpy(atr, ATR, sizeof ATR);
    *atrlen = card.powered ? (intptr_t)sizeof ATR : 0;
    return S_OK;
}

int32_t SCardTransmit(intptr_t hcard, const void *send_pci, const uint8_t *send, int32_t send_len,
                      void *recv_pci, uint8_t *recv, intptr_t *recv_len) {
    uint8_t out[16384];
    if (card_slot((int32_t)hcard) < 0) return E_INVALID_HANDLE;
    if (!card_present()) return W_REMOVED_CARD;
    if (!card.powered) return W_UNPOWERED_CARD;
    int n = apdu(send, send_len, out);
    if (n > *recv_len) return E_INSUFFICIENT_BUFFER;
    memcpy(recv, out, n);
    *recv_len = n;
    return S_OK;
}

int64_t SCardDisconnect(int32_t hcard, intptr_t disposition) {
    int slot = card_slot(hcard);
    if (slot < 0) return E_INVALID_HANDLE;
    cards[slot].handle = 0;
    if (disposition == 1) { /* SCARD_RESET_CARD */
        card.verified = card.app_selected = 0;
        card.current = NULL;
    } else if (disposition >= 2) { /* SCARD_UNPOWER_CARD, SCARD_EJECT_CARD */
        unpower();
    }
    return S_OK;
}

int64_t SCardCancel(int32_t ctx) {
    return context_slot(ctx) < 0 ? E_INVALID_HANDLE : S_OK;
}

int64_t SCardReleaseContext(int32_t ctx) {
    int slot = context_slot(ctx);
    if (slot < 0) return E_INVALID_HANDLE;
    contexts[slot] = 0;
    for (int i = 0; i < MAX_HANDLES; i++)
        if (cards[i].handle && cards[i].context == ctx) { cards[i].handle = 0; unpower(); }
    return S_OK;
}
