/* Stand-in for kernel32's FormatMessageA, built as libkernel32.so, which Mono loads for
 * "kernel32": it has the text of the PC/SC errors that the PC/SC stand-in returns. An unknown
 * code gives 0, as FormatMessage does. */
#include <stdint.h>
#include <stdio.h>

static const struct {
    uint32_t code;
    const char *text;
} messages[] = {
    {0x80100003, "The supplied handle was invalid."},
    {0x80100008, "The data buffer to receive returned data is too small for the returned data."},
    {0x80100009, "The specified reader name is not recognized."},
    {0x8010000C, "The operation requires a Smart Card, but no Smart Card is currently in the device."},
    {0x8010002E, "Cannot find a smart card reader."},
    {0x80100066, "The smart card is not responding to a reset."},
    {0x80100069, "The smart card has been removed, so that further communication is not possible."},
};

int32_t FormatMessageA(int32_t dwFlags, int32_t lpSource, int32_t dwMessageId, int32_t dwLanguageId, char *lpBuffer, int32_t nSize, int32_t Arguments)
{
    for (size_t i = 0; i < sizeof messages / sizeof messages[0]; i++)
        if (messages[i].code == (uint32_t)dwMessageId) {
            int written = snprintf(lpBuffer, (size_t)nSize, "%s\n", messages[i].text);
            return written < nSize ? written : 0;
        }
    return 0;
}
