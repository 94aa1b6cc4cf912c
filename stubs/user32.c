/* Stand-in for Windows' user32.dll keyboard input (keybd_event only), for tests on Linux:
   each event is appended as "down VK" or "up VK" to the file named by USER32_KEY_LOG,
   or written to standard error when it is unset. */
#include <stdio.h>
#include <stdlib.h>
#include <stdint.h>

#define KEYEVENTF_KEYUP 2

void keybd_event(unsigned char bVk, unsigned char bScan, unsigned int dwFlags, uintptr_t dwExtraInfo)
{
    const char *path = getenv("USER32_KEY_LOG");
    FILE *log = path ? fopen(path, "a") : stderr;
    if (!log) return;
    fprintf(log, "%s %d\n", (dwFlags & KEYEVENTF_KEYUP) ? "up" : "down", bVk);
    if (log != stderr) fclose(log);
}
