/* Stand-in for Windows' user32.dll, as libuser32.so for Mono: GetWindowThreadProcessId, which 013's
   GetProcessHandleNET calls with the stand-in AutoCAD's window handle (AcadApplication.HWND), which is the
   host's process id. A window is there while its process runs; the thread that made it is the process's main
   thread, whose id on Linux is the process id. */
#include <errno.h>
#include <signal.h>
#include <stdint.h>
#include <sys/types.h>

uint32_t GetWindowThreadProcessId(void *hwnd, uint32_t *processId)
{
    pid_t pid = (pid_t)(intptr_t)hwnd;
    if (pid <= 0 || (kill(pid, 0) != 0 && errno != EPERM)) return 0;
    if (processId) *processId = (uint32_t)pid;
    return (uint32_t)pid;
}
