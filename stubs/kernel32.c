/* Stand-in for the three kernel32 functions that MainForm declares, built as libkernel32.so
   into the program's folder. A process handle is the process id. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define STILL_ACTIVE 0x103

int64_t OpenProcess(int64_t desiredAccess, int64_t inheritHandle, int64_t processId)
{
    return processId;
}

/* STILL_ACTIVE while the process lives; once it has ended its exit code, or 0 where it
   cannot be known (it has been reaped). */
int64_t GetExitCodeProcess(int64_t process, int64_t *exitCode)
{
    char path[64], stat[1024];
    snprintf(path, sizeof path, "/proc/%lld/stat", (long long)process);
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

int64_t CloseHandle(int64_t object)
{
    return 1;
}
