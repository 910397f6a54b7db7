/*
 * Stand-in for Windows' kernel32, which is not to be had here: the two locale calls that
 * MdlDeclare.GetDecSeparator declares, built as libkernel32.so for Mono to load through
 * LD_LIBRARY_PATH. The locale is the user's as the C library reads it from the environment.
 */
#include <locale.h>
#include <stdlib.h>
#include <string.h>

#define LOCALE_USER_DEFAULT 0x0400
#define LOCALE_SDECIMAL 0x000E

/* The user's default locale, which GetLocaleInfoA below reads from the environment. */
int GetUserDefaultLCID(void)
{
    return LOCALE_USER_DEFAULT;
}

/*
 * Writes the decimal separator into data, null-terminated, and returns the characters written
 * with the null; returns 0 for any other item or a buffer too small.
 */
int GetLocaleInfoA(int locale, int type, char *data, int size)
{
    char *saved = strdup(setlocale(LC_NUMERIC, NULL));
    int length = 0;

    if (type == LOCALE_SDECIMAL && setlocale(LC_NUMERIC, "") != NULL) {
        length = strlen(localeconv()->decimal_point) + 1;
        if (length <= size)
            memcpy(data, localeconv()->decimal_point, length);
        else
            length = 0;
    }
    setlocale(LC_NUMERIC, saved);
    free(saved);
    return length;
}
