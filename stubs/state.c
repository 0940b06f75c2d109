/* Stand-in for Windows, for running the program under Mono: reads and writes the desktop's state
 * in the text file named by STUB_DESKTOP. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "state.h"

/* The whole file, with a terminating NUL, or NULL where it can't be read. */
static char *read_state(void)
{
    const char *path = getenv("STUB_DESKTOP");
    FILE *file = path ? fopen(path, "rb") : NULL;
    char *text;
    long size;

    if (!file)
        return NULL;
    fseek(file, 0, SEEK_END);
    size = ftell(file);
    rewind(file);
    text = malloc(size + 1);
    if (text)
        text[fread(text, 1, size, file)] = '\0';
    fclose(file);
    return text;
}

/* The index of the key that the line sets, or -1. */
static int line_key(const char *line, const char *const keys[], int n)
{
    for (int i = 0; i < n; i++) {
        size_t length = strlen(keys[i]);
        if (strncmp(line, keys[i], length) == 0 && line[length] == '=')
            return i;
    }
    return -1;
}

void state_numbers(const char *const keys[], int values[], int n)
{
    char *text = read_state();

    for (char *line = text ? strtok(text, "\r\n") : NULL; line; line = strtok(NULL, "\r\n")) {
        int i = line_key(line, keys, n);
        if (i >= 0)
            values[i] = (int)strtoll(line + strlen(keys[i]) + 1, NULL, 10);
    }
    free(text);
}

HRESULT state_write(const char *const keys[], const char *const values[], int n)
{
    const char *path = getenv("STUB_DESKTOP");
    char *text = read_state();
    FILE *file = path ? fopen(path, "wb") : NULL;

    if (file) {
        for (char *line = text ? strtok(text, "\r\n") : NULL; line; line = strtok(NULL, "\r\n"))
            if (line_key(line, keys, n) < 0)
                fprintf(file, "%s\n", line);
        for (int i = 0; i < n; i++)
            fprintf(file, "%s=%s\n", keys[i], values[i]);
        fclose(file);
    }
    free(text);
    return file ? S_OK : E_FAIL;
}
