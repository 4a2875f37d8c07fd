/* Stand-in for the UNLHA32.DLL archiver library: Unlha hands its command line to Debian's lhasa
 * (lha) and gives back its exit code and its output. "command archive [folder\] [files]": a word
 * that ends in a backslash is the folder to extract to; switches (-x1, -r2 ...) are left out.
 * "e" extracts without the archive's folders (lhasa's i), "x" with them. */
#include <fcntl.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>
#include <sys/wait.h>
#include "common.h"

int Unlha(void *hwnd, const char *cmdline, char *output, int size)
{
    char line[4096], *w[256], cmd[4200] = "", *argv[256];
    int n, argc = 0, fd[2], status, got = 0, r, i;
    pid_t pid;
    snprintf(line, sizeof line, "%s", cmdline ? cmdline : "");
    unix_path(line);
    n = split_words(line, w, 256);
    argv[argc++] = "lha";
    argv[argc++] = cmd;
    for (i = 0; i < n; i++) {
        size_t l = strlen(w[i]);
        if (w[i][0] == '-') continue;
        if (!cmd[0]) snprintf(cmd, sizeof cmd, "%s%s", w[i], w[i][0] == 'e' ? "fi" : w[i][0] == 'x' ? "f" : "");
        else if (argc > 2 && l > 1 && w[i][l - 1] == '/') snprintf(cmd + strlen(cmd), sizeof cmd - strlen(cmd), "w=%s", w[i]);
        else if (argc < 255) argv[argc++] = w[i];
    }
    argv[argc] = NULL;
    if (!cmd[0] || pipe(fd) != 0) return -1;
    if ((pid = fork()) == 0) {
        int null = open("/dev/null", O_RDONLY);
        dup2(null, 0);
        dup2(fd[1], 1);
        dup2(fd[1], 2);
        close(fd[0]);
        execvp("lha", argv);
        _exit(127);
    }
    close(fd[1]);
    while (size > 0 && (r = read(fd[0], output + got, size - 1 - got)) > 0) got += r;
    if (size > 0) output[got] = 0;
    while (read(fd[0], line, sizeof line) > 0)
        ;
    close(fd[0]);
    waitpid(pid, &status, 0);
    return WIFEXITED(status) ? WEXITSTATUS(status) : -1;
}
