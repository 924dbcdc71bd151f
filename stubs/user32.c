/* Stand-in for user32 and the download manager program, so that the toolbar runs off Windows.
 * The download manager's top-level window is a file named after the window's title in the current
 * folder: FindWindowEx finds the window while that file exists, and SendMessage with WM_COPYDATA
 * appends the text that the message carries to that file as a line. */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

#define WM_COPYDATA 0x4A

typedef struct {
    void *dwData;
    int cbData;
    const char *lpData;
} COPYDATASTRUCT;

static char window[4096];

void *FindWindowEx(void *parent, void *childAfter, const char *className, const char *title)
{
    if (title == NULL || access(title, F_OK) != 0)
        return NULL;
    snprintf(window, sizeof window, "%s", title);
    return (void *)1;
}

int SendMessage(int hWnd, int msg, int wParam, COPYDATASTRUCT *data)
{
    FILE *f;
    if (hWnd != 1 || msg != WM_COPYDATA || (f = fopen(window, "a")) == NULL)
        return 0;
    fprintf(f, "%.*s\n", (int)strnlen(data->lpData, data->cbData), data->lpData);
    fclose(f);
    return 1;
}
