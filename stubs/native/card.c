/* Stand-in cards, shared by the PC/SC stand-in (libwinscard.so) and the card rack stand-in.
 *
 * A list file holds one slot a line, "name = card file" ('#' starts a comment); a card file's
 * path is taken from the list file's folder, and nothing after '=' means no card. A card file
 * holds "atr <hex>" (no atr line: a mute card) and answers, "<command prefix hex> = <answer
 * hex>"; an empty prefix answers any command that nothing longer matches. */
#include "card.h"
#include <ctype.h>
#include <stdio.h>
#include <string.h>

static void trim(char *s)
{
    size_t n = strlen(s);
    while (n > 0 && isspace((unsigned char)s[n - 1]))
        s[--n] = '\0';
    size_t start = strspn(s, " \t");
    memmove(s, s + start, n - start + 1);
}

size_t parse_hex(const char *text, unsigned char *out, size_t max)
{
    size_t n = 0;
    unsigned int value;
    while (*text && n < max) {
        if (isspace((unsigned char)*text)) {
            text++;
            continue;
        }
        if (sscanf(text, "%2x", &value) != 1)
            break;
        out[n++] = (unsigned char)value;
        text += 2;
    }
    return n;
}

void format_hex(const unsigned char *bytes, size_t len, char *out)
{
    out[0] = '\0';
    for (size_t i = 0; i < len; i++)
        sprintf(out + strlen(out), i ? " %02X" : "%02X", bytes[i]);
}

static int read_card(const char *path, struct card *card)
{
    char line[1024];
    FILE *f = fopen(path, "r");
    memset(card, 0, sizeof *card);
    snprintf(card->file, sizeof card->file, "%.511s", path);
    if (!f)
        return 0;
    while (fgets(line, sizeof line, f)) {
        char *hash = strchr(line, '#'), *eq;
        if (hash)
            *hash = '\0';
        trim(line);
        if (strncmp(line, "atr", 3) == 0) {
            card->atr_len = parse_hex(line + 3, card->atr, sizeof card->atr);
        } else if ((eq = strchr(line, '=')) && card->rule_count < CARD_MAX_RULES) {
            struct card_rule *rule = &card->rules[card->rule_count++];
            *eq = '\0';
            rule->prefix_len = parse_hex(line, rule->prefix, CARD_MAX_BYTES);
            rule->answer_len = parse_hex(eq + 1, rule->answer, CARD_MAX_BYTES);
        }
    }
    fclose(f);
    return 1;
}

size_t read_slots(const char *list_file, struct slot *slots, size_t max)
{
    char line[1024], folder[512], path[1100];
    const char *slash;
    size_t count = 0;
    FILE *f = list_file ? fopen(list_file, "r") : NULL;
    if (!f)
        return 0;
    slash = strrchr(list_file, '/');
    snprintf(folder, sizeof folder, "%.*s", slash ? (int)(slash - list_file) : 1, slash ? list_file : ".");
    while (count < max && fgets(line, sizeof line, f)) {
        char *hash = strchr(line, '#'), *eq;
        if (hash)
            *hash = '\0';
        if (!(eq = strchr(line, '=')))
            continue;
        *eq = '\0';
        trim(line);
        trim(eq + 1);
        memset(&slots[count], 0, sizeof slots[count]);
        snprintf(slots[count].name, sizeof slots[count].name, "%.255s", line);
        if (eq[1]) {
            if (eq[1] == '/')
                snprintf(path, sizeof path, "%s", eq + 1);
            else
                snprintf(path, sizeof path, "%s/%s", folder, eq + 1);
            slots[count].has_card = read_card(path, &slots[count].card);
        }
        count++;
    }
    fclose(f);
    return count;
}

struct slot *find_slot(struct slot *slots, size_t count, const char *name)
{
    for (size_t i = 0; i < count; i++)
        if (strcmp(slots[i].name, name) == 0)
            return &slots[i];
    return NULL;
}

size_t card_answer(const struct card *card, const unsigned char *cmd, size_t cmd_len, unsigned char *answer)
{
    const struct card_rule *best = NULL;
    for (size_t i = 0; i < card->rule_count; i++) {
        const struct card_rule *rule = &card->rules[i];
        if (rule->prefix_len <= cmd_len && memcmp(rule->prefix, cmd, rule->prefix_len) == 0
            && (!best || rule->prefix_len > best->prefix_len))
            best = rule;
    }
    if (!best) {
        answer[0] = 0x6D;
        answer[1] = 0x00;
        return 2;
    }
    memcpy(answer, best->answer, best->answer_len);
    return best->answer_len;
}
