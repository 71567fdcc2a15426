/* Stand-in for a serial smart-card rack, on a pseudo-terminal.
 * Use: rack PORT RACK_FILE. PORT becomes a link to the pseudo-terminal, for the FTDI stand-in's
 * list; RACK_FILE holds the boards, "address = card file" a line (see card.c), read again on
 * each frame, so a card can be put in or taken out while it runs.
 *
 * A frame to the rack is 0x55, address, payload length - 1, payload, checksum (all bytes sum to
 * 0 mod 256); frames with a wrong checksum are ignored. The reply is 0x55, address, data length,
 * status, data, checksum. For addresses 1-255, "00" gives status 0 where no board is, 1 for a
 * board with no card, 2 for a card; "20" resets the card (5 with its ATR, 3 for a mute card);
 * "40" and a command gives the card's answer (status 5). "C0" to address 0 gives status C5 and a
 * state byte for each address from 1 to the highest board, 0x10 + its "00" status (3: mute).
 * Each reply is sent 10 ms after its request: a rack behind a USB serial link answers some
 * milliseconds later, not at once. */
#define _XOPEN_SOURCE 600
#define _DEFAULT_SOURCE
#include "card.h"
#include <fcntl.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <termios.h>
#include <unistd.h>

#define MAX_BOARDS 255

static struct slot boards[MAX_BOARDS];

static int read_byte(int fd)
{
    unsigned char b;
    return read(fd, &b, 1) == 1 ? b : -1;
}

static void reply(int fd, int address, int status, const unsigned char *data, size_t length)
{
    unsigned char frame[260];
    char hex[800];
    unsigned int sum = 0;
    if (length > 255)
        length = 255;
    frame[0] = 0x55;
    frame[1] = (unsigned char)address;
    frame[2] = (unsigned char)length;
    frame[3] = (unsigned char)status;
    memcpy(frame + 4, data, length);
    for (size_t i = 0; i < length + 4; i++)
        sum += frame[i];
    frame[length + 4] = (unsigned char)(256 - sum % 256);
    format_hex(frame, length + 5, hex);
    printf("Rx %s\n", hex);
    fflush(stdout);
    usleep(10000);
    if (write(fd, frame, length + 5) < 0)
        perror("write");
}

static void answer(int fd, const char *rack_file, int address, const unsigned char *payload, size_t length)
{
    size_t count = read_slots(rack_file, boards, MAX_BOARDS);
    unsigned char data[CARD_MAX_BYTES];
    char name[8];
    struct slot *board;
    int status;

    if (address == 0 && payload[0] == 0xC0) {
        size_t highest = 0;
        for (size_t i = 0; i < count; i++)
            if ((size_t)atoi(boards[i].name) > highest)
                highest = (size_t)atoi(boards[i].name);
        for (size_t a = 1; a <= highest; a++) {
            snprintf(name, sizeof name, "%zu", a);
            board = find_slot(boards, count, name);
            data[a - 1] = 0x10 + (!board ? 0 : !board->has_card ? 1 : board->card.atr_len ? 2 : 3);
        }
        reply(fd, 0, 0xC5, data, highest);
        return;
    }
    snprintf(name, sizeof name, "%d", address);
    board = address ? find_slot(boards, count, name) : NULL;
    status = !board ? 0 : !board->has_card ? 1 : 2;
    if (status == 2 && (payload[0] == 0x20 || payload[0] == 0x40) && !board->card.atr_len) {
        status = 3;
    } else if (status == 2 && payload[0] == 0x20) {
        reply(fd, address, 5, board->card.atr, board->card.atr_len);
        return;
    } else if (status == 2 && payload[0] == 0x40) {
        reply(fd, address, 5, data, card_answer(&board->card, payload + 1, length - 1, data));
        return;
    } else if (payload[0] != 0x00) {
        status = 0;
    }
    reply(fd, address, status, NULL, 0);
}

int main(int argc, char **argv)
{
    struct termios raw;
    int master, slave;
    const char *pts;
    if (argc != 3) {
        fprintf(stderr, "use: rack PORT RACK_FILE\n");
        return 2;
    }
    master = posix_openpt(O_RDWR | O_NOCTTY);
    if (master < 0 || grantpt(master) || unlockpt(master) || !(pts = ptsname(master))) {
        perror("posix_openpt");
        return 1;
    }
    /* Kept open so that the rack outlives galveTo closing and opening its port. */
    slave = open(pts, O_RDWR | O_NOCTTY);
    tcgetattr(slave, &raw);
    cfmakeraw(&raw);
    tcsetattr(slave, TCSANOW, &raw);
    unlink(argv[1]);
    if (symlink(pts, argv[1])) {
        perror("symlink");
        return 1;
    }
    printf("rack on %s (%s)\n", argv[1], pts);
    fflush(stdout);

    for (;;) {
        unsigned char frame[260];
        char hex[800];
        unsigned int sum = 0;
        int b = read_byte(master);
        size_t length;
        if (b < 0)
            return 0;
        if (b != 0x55)
            continue;
        frame[0] = 0x55;
        if ((b = read_byte(master)) < 0)
            return 0;
        frame[1] = (unsigned char)b;
        if ((b = read_byte(master)) < 0)
            return 0;
        frame[2] = (unsigned char)b;
        length = (size_t)frame[2] + 1;
        for (size_t i = 0; i <= length; i++) {
            if ((b = read_byte(master)) < 0)
                return 0;
            frame[3 + i] = (unsigned char)b;
        }
        for (size_t i = 0; i < length + 4; i++)
            sum += frame[i];
        format_hex(frame, length + 4, hex);
        printf("Tx %s\n", hex);
        fflush(stdout);
        if (sum % 256 != 0) {
            printf("bad checksum: ignored\n");
            fflush(stdout);
            continue;
        }
        answer(master, argv[2], frame[1], frame + 3, length);
    }
}
