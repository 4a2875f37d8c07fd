/* Helpers that the stand-ins share: paths as the code writes them, and command lines. */

/* Backslashes taken as slashes, in place. */
static inline void unix_path(char *s)
{
    for (; *s; s++)
        if (*s == '\\') *s = '/';
}

/* Splits s in place at spaces outside double quotes, taking the quotes off; argv ends with NULL. */
static inline int split_words(char *s, char **argv, int max)
{
    int n = 0, quoted = 0;
    char *out;
    while (*s && n < max - 1) {
        while (*s == ' ') s++;
        if (!*s) break;
        argv[n++] = out = s;
        for (; *s && (quoted || *s != ' '); s++)
            if (*s == '"') quoted = !quoted;
            else *out++ = *s;
        if (*s) s++;
        *out = 0;
    }
    argv[n] = NULL;
    return n;
}
