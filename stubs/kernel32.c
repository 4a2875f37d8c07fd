/* Stand-in for the Windows KERNEL32 library, built as KERNEL32 and kernel32: real INI files
 * (GetPrivateProfileStringA, WritePrivateProfileStringA, GetPrivateProfileSectionNamesA),
 * SearchPathA (the program's folder, the current folder, then PATH), SetDllDirectoryA and
 * CloseHandle (for the advapi32 stand-in's token, which holds nothing to close).
 * Backslashes in paths are taken as slashes; section and key names match without regard to case. */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/stat.h>
#include "common.h"

/* From the Mono runtime that loads this library: the program's own assembly. */
extern void *mono_assembly_get_main(void) __attribute__((weak));
extern void *mono_assembly_get_image(void *assembly) __attribute__((weak));
extern const char *mono_image_get_filename(void *image) __attribute__((weak));

/* A copy of the path with slashes. */
static char *unix_copy(const char *p)
{
    char *s = strdup(p ? p : "");
    unix_path(s);
    return s;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* The file as lines, without their line ends. */
typedef struct { char **line; int n; } ini_t;

static int ini_read(const char *file, ini_t *ini)
{
    char *path = unix_copy(file), buf[4096];
    FILE *f = fopen(path, "r");
    free(path);
    ini->line = NULL;
    ini->n = 0;
    if (!f) return 0;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        ini->line = realloc(ini->line, (ini->n + 1) * sizeof(char *));
        ini->line[ini->n++] = strdup(buf);
    }
    fclose(f);
    return 1;
}

static int ini_write(const char *file, ini_t *ini)
{
    char *path = unix_copy(file);
    FILE *f = fopen(path, "w");
    int i;
    free(path);
    if (!f) return 0;
    for (i = 0; i < ini->n; i++)
        if (ini->line[i]) fprintf(f, "%s\r\n", ini->line[i]);
    return fclose(f) == 0;
}

static void ini_free(ini_t *ini)
{
    int i;
    for (i = 0; i < ini->n; i++) free(ini->line[i]);
    free(ini->line);
}

/* The section name of line i into name, or 0 when it is no section line. */
static int is_section(const char *line, char *name, size_t size)
{
    char tmp[4096], *s, *e;
    snprintf(tmp, sizeof tmp, "%s", line);
    s = trim(tmp);
    if (*s != '[' || !(e = strchr(s, ']'))) return 0;
    *e = 0;
    snprintf(name, size, "%s", trim(s + 1));
    return 1;
}

/* The key of a key line into key, its value into value; 0 for other lines. */
static int is_key(const char *line, char *key, size_t ksize, char **value)
{
    char tmp[4096], *s, *eq;
    snprintf(tmp, sizeof tmp, "%s", line);
    s = trim(tmp);
    if (*s == ';' || *s == '[' || !(eq = strchr(s, '='))) return 0;
    *eq = 0;
    snprintf(key, ksize, "%s", trim(s));
    if (value) *value = strchr(line, '=') + 1;
    return 1;
}

/* First line of the section and the line after its end; -1 when it is missing. */
static int find_section(ini_t *ini, const char *sec, int *end)
{
    char name[4096];
    int i, start = -1;
    for (i = 0; i < ini->n; i++) {
        if (!ini->line[i] || !is_section(ini->line[i], name, sizeof name)) continue;
        if (start >= 0) break;
        if (strcasecmp(name, sec) == 0) start = i + 1;
    }
    *end = i;
    return start;
}

static int find_key(ini_t *ini, int start, int end, const char *key, char **value)
{
    char name[4096];
    int i;
    for (i = start; i < end; i++)
        if (ini->line[i] && is_key(ini->line[i], name, sizeof name, value) && strcasecmp(name, key) == 0)
            return i;
    return -1;
}

/* Copies a list of names, each ending in a NUL, and one more NUL after the last. A list that
 * does not fit fills the buffer, its last name cut short, and gives size - 2. */
static int put_list(char **names, int n, char *buf, int size)
{
    int len = 0, i, l;
    if (size < 2) return 0;
    for (i = 0; i < n; i++) {
        l = strlen(names[i]);
        if (len + l + 2 > size) {
            if (size - 2 > len) memcpy(buf + len, names[i], size - 2 - len);
            buf[size - 2] = buf[size - 1] = 0;
            return size - 2;
        }
        memcpy(buf + len, names[i], l + 1);
        len += l + 1;
    }
    buf[len] = 0;
    if (len == 0) buf[1] = 0;
    return len;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int size, const char *file)
{
    ini_t ini;
    char name[4096], *value = NULL, *names[1024], *v;
    int start, end, i, n = 0, len;
    if (size <= 0) return 0;
    ini_read(file, &ini);
    start = app ? find_section(&ini, app, &end) : -1;
    if (!key) {
        for (i = start; start >= 0 && i < end && n < 1024; i++)
            if (ini.line[i] && is_key(ini.line[i], name, sizeof name, NULL)) names[n++] = strdup(name);
        len = put_list(names, n, buf, size);
        while (n > 0) free(names[--n]);
        ini_free(&ini);
        return len;
    }
    if (start < 0 || find_key(&ini, start, end, key, &value) < 0) value = NULL;
    v = strdup(value ? value : (def ? def : ""));
    value = trim(v);
    len = strlen(value);
    /* A value in matching quotes is given without them. */
    if (len > 1 && (value[0] == '"' || value[0] == '\'') && value[len - 1] == value[0]) {
        value[--len] = 0;
        value++;
        len--;
    }
    if (len > size - 1) len = size - 1;
    memcpy(buf, value, len);
    buf[len] = 0;
    free(v);
    ini_free(&ini);
    return len;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    ini_t ini;
    char *value, line[8192];
    int start, end, i, ok;
    if (!app) return 1;
    ini_read(file, &ini);
    start = find_section(&ini, app, &end);
    if (!key) {
        /* No key removes the section with its header. */
        for (i = start - 1; start >= 0 && i < end; i++) {
            free(ini.line[i]);
            ini.line[i] = NULL;
        }
    } else if (!str) {
        if (start >= 0 && (i = find_key(&ini, start, end, key, &value)) >= 0) {
            free(ini.line[i]);
            ini.line[i] = NULL;
        }
    } else {
        snprintf(line, sizeof line, "%s=%s", key, str);
        if (start < 0) {
            ini.line = realloc(ini.line, (ini.n + 2) * sizeof(char *));
            snprintf(line, sizeof line, "[%s]", app);
            ini.line[ini.n++] = strdup(line);
            snprintf(line, sizeof line, "%s=%s", key, str);
            ini.line[ini.n++] = strdup(line);
        } else if ((i = find_key(&ini, start, end, key, &value)) >= 0) {
            free(ini.line[i]);
            ini.line[i] = strdup(line);
        } else {
            /* After the section's last key, before the blank lines that end it. */
            while (end > start && (!ini.line[end - 1] || !*trim(strcpy(line, ini.line[end - 1])))) end--;
            snprintf(line, sizeof line, "%s=%s", key, str);
            ini.line = realloc(ini.line, (ini.n + 1) * sizeof(char *));
            memmove(ini.line + end + 1, ini.line + end, (ini.n - end) * sizeof(char *));
            ini.line[end] = strdup(line);
            ini.n++;
        }
    }
    ok = ini_write(file, &ini);
    ini_free(&ini);
    return ok;
}

int GetPrivateProfileSectionNamesA(char *buf, int size, const char *file)
{
    ini_t ini;
    char name[4096], *names[1024];
    int i, n = 0, len;
    ini_read(file, &ini);
    for (i = 0; i < ini.n && n < 1024; i++)
        if (ini.line[i] && is_section(ini.line[i], name, sizeof name)) names[n++] = strdup(name);
    len = put_list(names, n, buf, size);
    while (n > 0) free(names[--n]);
    ini_free(&ini);
    return len;
}

/* dir/name when that file is there, matching the name without regard to case. */
static int find_in(const char *dir, const char *name, char *out, size_t size)
{
    DIR *d = opendir(*dir ? dir : ".");
    struct dirent *e;
    int found = 0;
    if (!d) return 0;
    while (!found && (e = readdir(d)))
        if (strcasecmp(e->d_name, name) == 0) {
            snprintf(out, size, "%s%s%s", dir, *dir && dir[strlen(dir) - 1] != '/' ? "/" : "", e->d_name);
            found = 1;
        }
    closedir(d);
    return found;
}

static int find_file(const char *dir, const char *file, char *out, size_t size)
{
    char path[4096], *slash;
    struct stat st;
    if (!strchr(file, '/')) return find_in(dir, file, out, size);
    snprintf(path, sizeof path, "%s%s%s", file[0] == '/' ? "" : dir, file[0] == '/' || !*dir ? "" : "/", file);
    if (stat(path, &st) == 0) {
        snprintf(out, size, "%s", path);
        return 1;
    }
    slash = strrchr(path, '/');
    *slash = 0;
    return find_in(*path ? path : "/", slash + 1, out, size);
}

int SearchPathA(const char *path, const char *file, const char *ext, int buflen, char *buf, void *filepart)
{
    char *name, *dirs, *dir, *save = NULL, found[4096] = "", cwd[2048], full[4096];
    const char *env = getenv("PATH");
    size_t l;
    if (!file || !*file) return 0;
    name = unix_copy(file);
    if (ext && *ext && !strchr(strrchr(name, '/') ? strrchr(name, '/') : name, '.')) {
        name = realloc(name, strlen(name) + strlen(ext) + 1);
        strcat(name, ext);
    }
    if (path) {
        dirs = unix_copy(path);
    } else {
        /* The program's folder, the current folder, then PATH. */
        char prog[4096] = "";
        void *main = mono_assembly_get_main ? mono_assembly_get_main() : NULL;
        if (main) snprintf(prog, sizeof prog, "%s", mono_image_get_filename(mono_assembly_get_image(main)));
        if (strrchr(prog, '/')) *strrchr(prog, '/') = 0;
        dirs = malloc(strlen(prog) + strlen(env ? env : "") + 8);
        sprintf(dirs, "%s:.:%s", prog, env ? env : "");
    }
    for (dir = strtok_r(dirs, ":;", &save); dir && !*found; dir = strtok_r(NULL, ":;", &save))
        find_file(dir, name, found, sizeof found);
    if (!*found && name[0] == '/') find_file("", name, found, sizeof found);
    free(dirs);
    free(name);
    if (!*found) return 0;
    if (found[0] != '/' && getcwd(cwd, sizeof cwd)) {
        snprintf(full, sizeof full, "%s/%s", cwd, found[0] == '.' && found[1] == '/' ? found + 2 : found);
        snprintf(found, sizeof found, "%s", full);
    }
    l = strlen(found);
    if ((int)l + 1 > buflen) return l + 1;
    memcpy(buf, found, l + 1);
    return l;
}

int CloseHandle(int handle)
{
    return handle != 0;
}

int SetDllDirectoryA(const char *dir)
{
    return 1;
}
