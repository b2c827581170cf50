/* Stand-in for the three kernel32 functions that MainForm declares, built as libkernel32.so
   into the program's folder, with Windows' widths (DWORD and BOOL 32 bits, HANDLE a pointer).
   A process handle is the process id. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define STILL_ACTIVE 0x103

void *OpenProcess(uint32_t desiredAccess, int32_t inheritHandle, uint32_t processId)
{
    return (void *)(intptr_t)processId;
}

/* STILL_ACTIVE while the process lives; once it has ended its exit code, or 0 where it
   cannot be known (it has been reaped). */
int32_t GetExitCodeProcess(void *process, uint32_t *exitCode)
{
    char path[64], stat[1024];
    snprintf(path, sizeof path, "/proc/%ld/stat", (long)(intptr_t)process);
    FILE *file = fopen(path, "r");
    size_t length = file ? fread(stat, 1, sizeof stat - 1, file) : 0;
    if (file)
        fclose(file);
    stat[length] = 0;
    char *state = strrchr(stat, ')');
    if (!state)
        *exitCode = 0;
    else if (state[2] != 'Z')
        *exitCode = STILL_ACTIVE;
    else
        *exitCode = (atoi(strrchr(stat, ' ') + 1) >> 8) & 0xff;
    return 1;
}

int32_t CloseHandle(void *object)
{
    return 1;
}
