/*
 * Stand-in for Windows' user32 library, which is not to be had here: only the SendMessageW calls
 * that CommandLink makes. Built as libuser32.so, Mono binds the "user32" declarations to it.
 * Per window handle it keeps the note (UTF-16) and the shield flag, and answers BCM_SETNOTE,
 * BCM_GETNOTELENGTH, BCM_GETNOTE and BCM_SETSHIELD from them; any other message answers 0.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define BCM_FIRST 0x1600
#define BCM_SETNOTE (BCM_FIRST + 9)
#define BCM_GETNOTE (BCM_FIRST + 10)
#define BCM_GETNOTELENGTH (BCM_FIRST + 11)
#define BCM_SETSHIELD (BCM_FIRST + 12)

typedef uint16_t wchar16;

struct window {
    void *handle;
    wchar16 *note;
    size_t note_length;
    int shield;
    struct window *next;
};

static struct window *windows;

static struct window *window_of(void *handle)
{
    struct window *window;
    for (window = windows; window != NULL; window = window->next) {
        if (window->handle == handle) {
            return window;
        }
    }
    window = calloc(1, sizeof *window);
    window->handle = handle;
    window->next = windows;
    windows = window;
    return window;
}

/* wParam and lParam are pointer-sized, as on Windows; a BOOL in lParam uses its low 32 bits. */
int SendMessageW(void *handle, unsigned int message, intptr_t wparam, intptr_t lparam)
{
    struct window *window;
    const wchar16 *text;
    int *size;
    size_t count;

    switch (message) {
    case BCM_SETNOTE:
        window = window_of(handle);
        text = (const wchar16 *)lparam;
        for (count = 0; text != NULL && text[count] != 0; count++) {
        }
        free(window->note);
        window->note = malloc((count + 1) * sizeof *text);
        if (count > 0) {
            memcpy(window->note, text, count * sizeof *text);
        }
        window->note[count] = 0;
        window->note_length = count;
        return 1;
    case BCM_GETNOTELENGTH:
        return (int)window_of(handle)->note_length;
    case BCM_GETNOTE:
        window = window_of(handle);
        size = (int *)wparam;
        if (size == NULL || *size <= 0 || lparam == 0) {
            return 0;
        }
        count = window->note_length < (size_t)*size ? window->note_length : (size_t)*size - 1;
        if (count > 0) {
            memcpy((wchar16 *)lparam, window->note, count * sizeof(wchar16));
        }
        ((wchar16 *)lparam)[count] = 0;
        return count == window->note_length;
    case BCM_SETSHIELD:
        window_of(handle)->shield = (int32_t)lparam != 0;
        return 1;
    default:
        return 0;
    }
}
