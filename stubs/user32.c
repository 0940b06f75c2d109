/* Stand-in for Windows' user32.dll, for running the program under Mono: a desktop whose one
 * top-level window is the shell's, class "Progman". */
#include <stddef.h>
#include <string.h>

#define PROGMAN_WINDOW ((void *)0x10010)

void *FindWindowA(const char *class_name, const char *window_name)
{
    if (class_name && strcmp(class_name, "Progman") == 0
        && (!window_name || strcmp(window_name, "Program Manager") == 0))
        return PROGMAN_WINDOW;
    return NULL;
}

int SendMessageA(void *window, int message, int wparam, int lparam)
{
    (void)window, (void)message, (void)wparam, (void)lparam;
    return 0;
}
