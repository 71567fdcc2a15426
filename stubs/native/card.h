/* Stand-in cards for the PC/SC and card rack stand-ins (see card.c). */
#ifndef CARD_H
#define CARD_H
#include <stddef.h>

#define CARD_MAX_RULES 32
#define CARD_MAX_BYTES 258

struct card_rule {
    unsigned char prefix[CARD_MAX_BYTES];
    size_t prefix_len;
    unsigned char answer[CARD_MAX_BYTES];
    size_t answer_len;
};

struct card {
    char file[512];
    unsigned char atr[36];
    size_t atr_len;              /* 0: a mute card */
    struct card_rule rules[CARD_MAX_RULES];
    size_t rule_count;
};

/* One "name = card file" line of a readers or rack file; no card file: an empty slot. */
struct slot {
    char name[256];
    int has_card;
    struct card card;
};

/* Reads the slots of a "name = card file" list; returns their count (at most max). */
size_t read_slots(const char *list_file, struct slot *slots, size_t max);
/* Finds the slot of that name, or returns NULL. */
struct slot *find_slot(struct slot *slots, size_t count, const char *name);
/* The card's answer to a command: the longest matching prefix wins; no match gives 6D 00. */
size_t card_answer(const struct card *card, const unsigned char *cmd, size_t cmd_len, unsigned char *answer);
/* Reads hex pairs (spaces allowed) into out; returns the byte count. */
size_t parse_hex(const char *text, unsigned char *out, size_t max);
/* Writes bytes as "AA BB CC" into out. */
void format_hex(const unsigned char *bytes, size_t len, char *out);

#endif
