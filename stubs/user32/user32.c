/* Stand-in for the Windows User32.dll calls of the WinAmp plug-in, built with gcc into
   libuser32.so and mapped for Mono by the plug-in's dllmap. A window exists while the
   environment variable USER32_WINDOW_CLASS names its class; each message sent is appended to
   the file that USER32_LOG names. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>

/* The one window that exists gets the handle 1. */
int FindWindow(const char *className, const char *windowName)
{
    const char *open = getenv("USER32_WINDOW_CLASS");
    return open != NULL && className != NULL && strcmp(open, className) == 0;
}

int SendMessage(int hWnd, int msg, int wParam, int lParam)
{
    const char *path = getenv("USER32_LOG");
    FILE *log = path ? fopen(path, "a") : NULL;
    if (log) {
        fprintf(log, "SendMessage(%d, 0x%x, %d, %d)\n", hWnd, msg, wParam, lParam);
        fclose(log);
    }
    return 0;
}

/* Letters map to their capital's virtual key, with the shift flag for capitals; digits to
   themselves. */
short VkKeyScan(char ch)
{
    if (islower((unsigned char)ch)) return (short)toupper((unsigned char)ch);
    if (isupper((unsigned char)ch)) return (short)(0x100 | ch);
    if (isdigit((unsigned char)ch)) return ch;
    return -1;
}

/* Map type 0: virtual key to the scan code of a US keyboard. */
unsigned int MapVirtualKey(unsigned int code, unsigned int mapType)
{
    static const char *rows[] = { "1234567890", "QWERTYUIOP", "ASDFGHJKL", "ZXCVBNM" };
    static const unsigned int first[] = { 0x02, 0x10, 0x1E, 0x2C };
    int i;
    for (i = 0; mapType == 0 && code != 0 && i < 4; i++) {
        const char *at = strchr(rows[i], (int)(code & 0xFF));
        if (at) return first[i] + (unsigned int)(at - rows[i]);
    }
    return 0;
}
