/* Stand-in for the Windows DLL shell32.dll, built as libshell32.so so that Win32Utils'
   StartApplicationOsk runs under Mono on Linux. Only the function it calls. */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

/* Starts file, searched on PATH, with parameters split at spaces, in directory when one is
   given, without waiting. Gives 33 when it started, else 2 (file not found). */
intptr_t ShellExecuteA(void *hwnd, const char *operation, const char *file,
                       const char *parameters, const char *directory, int show)
{
    char *argv[64], *args, *p;
    int fds[2], err = 0, n = 0;
    ssize_t got;
    pid_t pid;

    (void)hwnd; (void)operation; (void)show;
    if (file == NULL || pipe2(fds, O_CLOEXEC) != 0)
        return 2;
    pid = fork();
    if (pid == 0) {
        /* The grandchild runs the program, so nobody has to wait for it. */
        if (fork() == 0) {
            args = strdup(parameters ? parameters : "");
            argv[n++] = (char *)file;
            for (p = strtok(args, " "); p != NULL && n < 63; p = strtok(NULL, " "))
                argv[n++] = p;
            argv[n] = NULL;
            if (directory == NULL || *directory == '\0' || chdir(directory) == 0)
                execvp(file, argv);
            err = errno;
            write(fds[1], &err, sizeof err);
            _exit(127);
        }
        _exit(0);
    }
    close(fds[1]);
    if (pid > 0)
        waitpid(pid, NULL, 0);
    /* The pipe closes unread on a successful exec. */
    got = read(fds[0], &err, sizeof err);
    close(fds[0]);
    return pid > 0 && got == 0 ? 33 : 2;
}
