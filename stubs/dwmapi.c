/* Stand-in for Windows' dwmapi.dll, for running the program under Mono: the window manager's
 * composition flag and glass colour, kept in the desktop's state (state.c). */
#include <stdio.h>
#include "state.h"

/* Seven 32-bit fields, as Windows lays out DWM_COLORIZATION_PARAMS. */
typedef struct {
    int fields[7];
} DWM_COLORIZATION_PARAMS;

static const char *const field_keys[7] = {
    "Color1", "Color2", "Intensity", "Unknown1", "Unknown2", "Unknown3", "Opaque"
};

/* Mono ignores PreserveSig:=False and calls this with no argument: the BOOL it answers is the flag. */
int DwmIsCompositionEnabled(void)
{
    const char *key = "Composition";
    int composition = 1;

    state_numbers(&key, &composition, 1);
    return composition != 0;
}

/* Exported by ordinal on Windows; Mono looks the ordinals up by these literal names. */
HRESULT DwmGetColorizationParameters(DWM_COLORIZATION_PARAMS *parameters) __asm__("\"#127\"");
HRESULT DwmSetColorizationParameters(DWM_COLORIZATION_PARAMS *parameters, unsigned int unknown) __asm__("\"#131\"");

HRESULT DwmGetColorizationParameters(DWM_COLORIZATION_PARAMS *parameters)
{
    *parameters = (DWM_COLORIZATION_PARAMS){ { 0 } };
    state_numbers(field_keys, parameters->fields, 7);
    return S_OK;
}

HRESULT DwmSetColorizationParameters(DWM_COLORIZATION_PARAMS *parameters, unsigned int unknown)
{
    char text[7][24];
    const char *values[7];

    (void)unknown;
    for (int i = 0; i < 7; i++) {
        snprintf(text[i], sizeof text[i], "%d", parameters->fields[i]);
        values[i] = text[i];
    }
    return state_write(field_keys, values, 7);
}
