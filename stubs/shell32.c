/* Stand-in for the Windows SHELL32 library, built as SHELL32 and shell32.dll.
 * ShellExecuteA starts the program with its arguments in the given folder (above 32 on success,
 * 2 when it is not found); SHFileOperation copies, moves, renames and deletes files (0 on
 * success); ShellExecuteEx, asked for "properties", only reports on stderr. */
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <glob.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include "common.h"

extern char **environ;
extern int SearchPathA(const char *path, const char *file, const char *ext, int buflen, char *buf, void *filepart);

int ShellExecuteA(void *hwnd, const char *op, const char *file, const char *params, const char *dir, int show)
{
    char prog[4096], args[8192], cwd[4096], *argv[256];
    pid_t pid;
    int rc;
    if (!file || SearchPathA(NULL, file, NULL, sizeof prog, prog, NULL) <= 0) return 2;
    snprintf(args, sizeof args, "%s", params ? params : "");
    argv[0] = prog;
    split_words(args, argv + 1, 255);
    fprintf(stderr, "shell32 stand-in: ShellExecuteA(%s, %s, %s, %s)\n", op ? op : "", prog, params ? params : "", dir ? dir : "");
    if (!getcwd(cwd, sizeof cwd)) cwd[0] = 0;
    if (dir && *dir) {
        char d[4096];
        snprintf(d, sizeof d, "%s", dir);
        unix_path(d);
        if (chdir(d) != 0) return 3;
    }
    rc = posix_spawn(&pid, prog, NULL, NULL, argv, environ);
    if (*cwd && chdir(cwd) != 0) return 0;
    return rc == 0 ? 42 : 2;
}

typedef struct {
    void *hwnd;
    int func;
    char *from;
    char *to;
    short flags;
    int aborted;
    int mappings;
    char *title;
} SHFILEOPSTRUCTA;

static int run(char *const argv[])
{
    pid_t pid;
    int status;
    if (posix_spawnp(&pid, argv[0], NULL, NULL, argv, environ) != 0) return 1;
    waitpid(pid, &status, 0);
    return WIFEXITED(status) ? WEXITSTATUS(status) : 1;
}

/* FO_MOVE 1, FO_COPY 2, FO_DELETE 3, FO_RENAME 4; each name list ends with two NULs. The source
 * may hold wildcards. */
int SHFileOperation(SHFILEOPSTRUCTA *op)
{
    char from[4096], to[4096], *argv[1024];
    glob_t g;
    size_t i;
    int n = 0, rc;
    if (!op->from || !*op->from) return 2;
    snprintf(from, sizeof from, "%s", op->from);
    snprintf(to, sizeof to, "%s", op->to ? op->to : "");
    unix_path(from);
    unix_path(to);
    fprintf(stderr, "shell32 stand-in: SHFileOperation(%d, %s, %s, flags 0x%x)\n", op->func, from, to, op->flags);
    if (glob(from, 0, NULL, &g) != 0) return 2;
    switch (op->func) {
    case 1: case 4: argv[n++] = "mv"; argv[n++] = "-f"; break;
    case 2: argv[n++] = "cp"; argv[n++] = "-Rf"; break;
    case 3: argv[n++] = "rm"; argv[n++] = "-rf"; break;
    default: globfree(&g); return 0x7c;
    }
    for (i = 0; i < g.gl_pathc && n < 1020; i++) argv[n++] = g.gl_pathv[i];
    if (op->func != 3) argv[n++] = to;
    argv[n] = NULL;
    rc = run(argv);
    globfree(&g);
    return rc ? 0x7c : 0;
}

typedef struct {
    int size;
    int mask;
    void *hwnd;
    char *verb;
    char *file;
} SHELLEXECUTEINFOA;

int ShellExecuteEx(SHELLEXECUTEINFOA *info)
{
    fprintf(stderr, "shell32 stand-in: ShellExecuteEx(%s, %s)\n", info->verb ? info->verb : "", info->file ? info->file : "");
    return 1;
}
