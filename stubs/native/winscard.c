/* Stand-in for PC/SC (winscard.dll), built as libwinscard.so, which Mono loads for it. It has
 * only the functions that galveTo calls, with the integer widths its Declares give them.
 *
 * The readers and their cards come from the list file that PCSC_STANDIN_READERS names (see
 * card.c), read again on each call, so a card can be put in or taken out while galveTo runs.
 * When PCSC_STANDIN_LOG names a file, each connection, transaction and exchange is written
 * there. */
#include "card.h"
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SCARD_E_INVALID_HANDLE 0x80100003
#define SCARD_E_INSUFFICIENT_BUFFER 0x80100008
#define SCARD_E_UNKNOWN_READER 0x80100009
#define SCARD_E_NO_SMARTCARD 0x8010000C
#define SCARD_E_NO_READERS_AVAILABLE 0x8010002E
#define SCARD_W_UNRESPONSIVE_CARD 0x80100066
#define SCARD_W_REMOVED_CARD 0x80100069

#define STATE_CHANGED 0x2
#define STATE_UNKNOWN 0x4
#define STATE_EMPTY 0x10
#define STATE_PRESENT 0x20
#define STATE_EXCLUSIVE 0x80
#define STATE_INUSE 0x100
#define STATE_MUTE 0x200

#define MAX_READERS 16
#define MAX_HANDLES 256

typedef struct {
    const char *szReader;
    int32_t pvUserData;
    int32_t dwCurrentState;
    int32_t dwEventState;
    int32_t cbAtr;
    unsigned char rgbAtr[36];
} SCARD_READERSTATEA;

typedef struct {
    int32_t dwProtocol;
    int32_t cbPciLength;
} SCARD_IO_REQUEST;

struct handle {
    int open;
    int exclusive;
    char reader[256];
    char card_file[512];
};

static struct slot readers[MAX_READERS];
static struct handle handles[MAX_HANDLES];
static int handle_count;

static size_t load(void)
{
    return read_slots(getenv("PCSC_STANDIN_READERS"), readers, MAX_READERS);
}

static void trace(const char *format, ...)
{
    const char *file = getenv("PCSC_STANDIN_LOG");
    FILE *f = file ? fopen(file, "a") : NULL;
    va_list args;
    if (!f)
        return;
    va_start(args, format);
    vfprintf(f, format, args);
    va_end(args);
    fputc('\n', f);
    fclose(f);
}

/* The open handle's reader, if the card it was opened on is still there. */
static struct slot *card_of(int32_t hCard, int32_t *error)
{
    struct slot *slot;
    if (hCard < 1 || hCard > handle_count || !handles[hCard - 1].open) {
        *error = (int32_t)SCARD_E_INVALID_HANDLE;
        return NULL;
    }
    slot = find_slot(readers, load(), handles[hCard - 1].reader);
    if (!slot || !slot->has_card || strcmp(slot->card.file, handles[hCard - 1].card_file) != 0) {
        *error = (int32_t)SCARD_W_REMOVED_CARD;
        return NULL;
    }
    *error = 0;
    return slot;
}

int32_t SCardEstablishContext(int32_t dwScope, void *pvReserved1, void *pvReserved2, intptr_t *phContext)
{
    *phContext = 1;
    return 0;
}

int32_t SCardReleaseContext(int32_t hContext)
{
    return 0;
}

int32_t SCardCancel(int32_t hContext)
{
    return 0;
}

int32_t SCardListReadersA(int32_t hContext, const char *mszGroups, char *mszReaders, int32_t *pcchReaders)
{
    size_t count = load(), needed = 1, at = 0;
    if (count == 0)
        return (int32_t)SCARD_E_NO_READERS_AVAILABLE;
    for (size_t i = 0; i < count; i++)
        needed += strlen(readers[i].name) + 1;
    if (mszReaders && *pcchReaders < (int32_t)needed) {
        *pcchReaders = (int32_t)needed;
        return (int32_t)SCARD_E_INSUFFICIENT_BUFFER;
    }
    *pcchReaders = (int32_t)needed;
    if (!mszReaders)
        return 0;
    for (size_t i = 0; i < count; i++) {
        strcpy(mszReaders + at, readers[i].name);
        at += strlen(readers[i].name) + 1;
    }
    mszReaders[at] = '\0';
    return 0;
}

int32_t SCardGetStatusChangeA(int32_t hContext, int32_t dwTimeout, SCARD_READERSTATEA *rgReaderStates, int32_t cReaders)
{
    size_t count = load();
    for (int32_t r = 0; r < cReaders; r++) {
        SCARD_READERSTATEA *state = &rgReaderStates[r];
        struct slot *slot = find_slot(readers, count, state->szReader);
        int32_t event = STATE_UNKNOWN;
        state->cbAtr = 0;
        if (slot && !slot->has_card) {
            event = STATE_EMPTY;
        } else if (slot) {
            event = STATE_PRESENT | (slot->card.atr_len ? 0 : STATE_MUTE);
            for (int h = 0; h < handle_count; h++)
                if (handles[h].open && strcmp(handles[h].reader, slot->name) == 0)
                    event |= STATE_INUSE | (handles[h].exclusive ? STATE_EXCLUSIVE : 0);
            state->cbAtr = (int32_t)slot->card.atr_len;
            memcpy(state->rgbAtr, slot->card.atr, slot->card.atr_len);
        }
        if (event != state->dwCurrentState)
            event |= STATE_CHANGED;
        state->dwEventState = event;
    }
    return 0;
}

int32_t SCardConnectA(int32_t hContext, const char *szReader, int32_t dwShareMode, int32_t dwPreferredProtocols, int32_t *phCard, int32_t *pdwActiveProtocol)
{
    struct slot *slot = find_slot(readers, load(), szReader);
    struct handle *handle;
    if (!slot)
        return (int32_t)SCARD_E_UNKNOWN_READER;
    if (!slot->has_card)
        return (int32_t)SCARD_E_NO_SMARTCARD;
    if (!slot->card.atr_len)
        return (int32_t)SCARD_W_UNRESPONSIVE_CARD;
    if (handle_count == MAX_HANDLES)
        handle_count = 0;
    handle = &handles[handle_count++];
    handle->open = 1;
    handle->exclusive = dwShareMode == 1;
    snprintf(handle->reader, sizeof handle->reader, "%s", slot->name);
    snprintf(handle->card_file, sizeof handle->card_file, "%s", slot->card.file);
    *phCard = handle_count;
    *pdwActiveProtocol = 1;
    trace("SCardConnect %d %s", *phCard, slot->name);
    return 0;
}

int32_t SCardDisconnect(int32_t hCard, int32_t dwDisposition)
{
    if (hCard < 1 || hCard > handle_count || !handles[hCard - 1].open)
        return (int32_t)SCARD_E_INVALID_HANDLE;
    handles[hCard - 1].open = 0;
    trace("SCardDisconnect %d %s", hCard, handles[hCard - 1].reader);
    return 0;
}

int32_t SCardBeginTransaction(int32_t hCard)
{
    int32_t error;
    struct slot *slot = card_of(hCard, &error);
    if (slot)
        trace("SCardBeginTransaction %d %s", hCard, slot->name);
    return error;
}

int32_t SCardStatusA(int32_t hCard, char *mszReaderNames, int32_t *pcchReaderLen, int32_t *pdwState, int32_t *pdwProtocol, unsigned char *pbAtr, int32_t *pcbAtrLen)
{
    int32_t error;
    struct slot *slot = card_of(hCard, &error);
    int32_t needed;
    if (!slot)
        return error;
    needed = (int32_t)strlen(slot->name) + 2;
    if (mszReaderNames && *pcchReaderLen >= needed) {
        strcpy(mszReaderNames, slot->name);
        mszReaderNames[needed - 1] = '\0';
    }
    *pcchReaderLen = needed;
    *pdwState = 6; /* SCARD_SPECIFIC */
    *pdwProtocol = 1;
    if (*pcbAtrLen < (int32_t)slot->card.atr_len)
        return (int32_t)SCARD_E_INSUFFICIENT_BUFFER;
    memcpy(pbAtr, slot->card.atr, slot->card.atr_len);
    *pcbAtrLen = (int32_t)slot->card.atr_len;
    return 0;
}

int32_t SCardTransmit(int32_t hCard, SCARD_IO_REQUEST *pioSendPci, const unsigned char *pbSendBuffer, int32_t cbSendLength, SCARD_IO_REQUEST *pioRecvPci, unsigned char *pbRecvBuffer, int32_t *pcbRecvLength)
{
    int32_t error;
    struct slot *slot = card_of(hCard, &error);
    unsigned char answer[CARD_MAX_BYTES];
    char command_hex[3 * CARD_MAX_BYTES + 1], answer_hex[3 * CARD_MAX_BYTES + 1];
    size_t length;
    if (!slot)
        return error;
    length = card_answer(&slot->card, pbSendBuffer, (size_t)cbSendLength, answer);
    if ((int32_t)length > *pcbRecvLength)
        return (int32_t)SCARD_E_INSUFFICIENT_BUFFER;
    memcpy(pbRecvBuffer, answer, length);
    *pcbRecvLength = (int32_t)length;
    format_hex(pbSendBuffer, (size_t)cbSendLength, command_hex);
    format_hex(answer, length, answer_hex);
    trace("SCardTransmit %d %s: %s -> %s", hCard, slot->name, command_hex, answer_hex);
    return 0;
}
