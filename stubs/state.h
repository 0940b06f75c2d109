/* Stand-in for Windows, for running the program under Mono: the desktop's state, shared by the
 * stand-in libraries. It is one text file named by STUB_DESKTOP, one Key=value a line. */
#ifndef STATE_H
#define STATE_H

typedef int HRESULT;

#define S_OK 0
#define E_FAIL ((HRESULT)0x80004005)

/* Reads each of the n keys' values as a decimal integer; a key or file that is absent leaves
 * its value as the caller set it. */
void state_numbers(const char *const keys[], int values[], int n);

/* Sets each of the n keys to its value, keeping the file's other keys. */
HRESULT state_write(const char *const keys[], const char *const values[], int n);

#endif
