/* Stand-in for kernel32, a Windows DLL that can't be had here: only the three console calls that
   Module1.ConsoleProp declares. Built as libkernel32.so beside dipn.exe, where Mono finds it.
   On a terminal they do their work with escape sequences; to no terminal they write nothing. */
#include <stdint.h>
#include <stdio.h>
#include <unistd.h>

void SetConsoleTitle(const char *title)
{
    if (isatty(1)) dprintf(1, "\033]0;%s\007", title);
}

/* STD_INPUT_HANDLE -10, STD_OUTPUT_HANDLE -11 and STD_ERROR_HANDLE -12 become descriptors 0, 1, 2. */
intptr_t GetStdHandle(int32_t nStdHandle)
{
    return -10 - nStdHandle;
}

/* Bits 0-2 foreground (blue, green, red), bit 3 bright, bits 4-6 background. */
int32_t SetConsoleTextAttribute(intptr_t hConsoleOutput, int32_t wAttributes)
{
    static const int ansi[8] = {0, 4, 2, 6, 1, 5, 3, 7};
    if (!isatty((int)hConsoleOutput)) return 0;
    dprintf((int)hConsoleOutput, "\033[%d;%dm", (wAttributes & 8 ? 90 : 30) + ansi[wAttributes & 7],
            40 + ansi[(wAttributes >> 4) & 7]);
    return 1;
}
