/*
 * Stand-in for the clipboard calls of user32 (OpenClipboard, GetClipboardData, CloseClipboard),
 * built as libuser32.so. The clipboard here is the X clipboard: a DIB is offered there under the
 * target PIXMAP, and xclip reads it. GetClipboardData(CF_DIB) answers a file descriptor from
 * which the packed DIB is read; it stays valid until CloseClipboard.
 */
#include <stdio.h>

#define CF_DIB 8

static int is_open;
static FILE *data;

static void release(void)
{
    if (data)
        fclose(data);
    data = NULL;
}

int OpenClipboard(int hwnd)
{
    (void)hwnd;
    is_open = 1;
    return 1;
}

int GetClipboardData(int format)
{
    char chunk[65536];
    size_t n, total = 0;
    FILE *xclip;

    if (!is_open || format != CF_DIB)
        return 0;
    release();
    xclip = popen("timeout 5 xclip -o -selection clipboard -t PIXMAP 2>/dev/null", "r");
    if (!xclip)
        return 0;
    data = tmpfile();
    while (data && (n = fread(chunk, 1, sizeof chunk, xclip)) > 0)
        total += fwrite(chunk, 1, n, data);
    if (pclose(xclip) != 0 || total == 0) {
        release();
        return 0;
    }
    rewind(data);
    return fileno(data);
}

int CloseClipboard(void)
{
    release();
    is_open = 0;
    return 1;
}
