/* Stand-in for the two Windows DLL functions the project calls (kernel32 SetThreadExecutionState,
 * shell32 ShellExecuteA), which do not exist on this system. Mono reaches this library through
 * the <dllmap> entries of TimedEmailOrganizer.dll.config and TimedEmailOrganizerProp.dll.config. */
#include <spawn.h>
#include <string.h>
#include <strings.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

#define ES_CONTINUOUS 0x80000000u

/* The thread's execution state: only a call with ES_CONTINUOUS changes it; every call returns
 * the state before the call. */
static unsigned int state = ES_CONTINUOUS;

unsigned int SetThreadExecutionState(unsigned int esFlags)
{
    unsigned int previous = state;
    if (esFlags & ES_CONTINUOUS)
        state = esFlags;
    return previous;
}

/* "open" (or no operation) hands an existing file to xdg-open without waiting for it and returns
 * 42; a missing file gives 2 (file not found), no opener or another operation 31 (no association). */
int ShellExecuteA(void *hwnd, const char *op, const char *file, const char *params,
                  const char *dir, int show)
{
    (void)hwnd; (void)params; (void)dir; (void)show;
    if (op && *op && strcasecmp(op, "open") != 0)
        return 31;
    if (!file || access(file, F_OK) != 0)
        return 2;
    char *argv[] = {"sh", "-c",
        "command -v xdg-open >/dev/null || exit 1; xdg-open \"$1\" >/dev/null 2>&1 &",
        "sh", (char *)file, NULL};
    pid_t pid;
    int status;
    if (posix_spawn(&pid, "/bin/sh", NULL, NULL, argv, environ) != 0
        || waitpid(pid, &status, 0) != pid || !WIFEXITED(status) || WEXITSTATUS(status) != 0)
        return 31;
    return 42;
}
