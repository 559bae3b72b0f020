/* Stand-in for kernel32.dll, built as libkernel32.so: only the three functions that
   src/modIsRunning.vb declares, answered from /proc. The process id is its own handle. */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

int OpenProcess(int desiredAccess, int inheritHandle, int processId)
{
    char path[64];
    snprintf(path, sizeof path, "/proc/%d", processId);
    return access(path, F_OK) == 0 ? processId : 0;
}

/* 259 (STILL_ACTIVE) while the process is not a zombie, 0 once it is gone. */
int GetExitCodeProcess(int process, int *exitCode)
{
    char path[64], stat[512], *close;
    FILE *f;
    size_t n = 0;
    snprintf(path, sizeof path, "/proc/%d/stat", process);
    if ((f = fopen(path, "r")) != NULL) {
        n = fread(stat, 1, sizeof stat - 1, f);
        fclose(f);
    }
    stat[n] = 0;
    close = strrchr(stat, ')');
    *exitCode = close && close[1] == ' ' && close[2] != 'Z' ? 259 : 0;
    return 1;
}

int CloseHandle(int object)
{
    return 1;
}
