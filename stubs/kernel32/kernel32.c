/*
 * Stand-in for Windows' kernel32.dll (not to be had here), for the one entry point the program's
 * trial start calls: GetWindowsDirectoryA. It answers one fixed folder that exists on every
 * machine, where the trial keeps its start date; no setting or environment variable changes it.
 * Built by gcc into libkernel32.so beside DNC.exe.
 */
#include <stdint.h>
#include <string.h>

#define WINDOWS_DIRECTORY "/var/tmp"

/* Copies the folder into the buffer and returns its length; the size it needs when it does not fit. */
int64_t GetWindowsDirectoryA(char *buffer, int64_t size)
{
    int64_t length = (int64_t)strlen(WINDOWS_DIRECTORY);
    if (buffer == NULL || size <= length)
        return length + 1;
    memcpy(buffer, WINDOWS_DIRECTORY, (size_t)length + 1);
    return length;
}
