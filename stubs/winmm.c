/* Stand-in for the Windows winmm library (winmm.dll). PlaySoundA checks the sound file and
 * reports it on stderr. mciSendStringA and mciGetErrorStringA drive a stand-in CD-audio device:
 * a disc of 8 tracks of 3 seconds each, opened under an alias, that plays a span in real time,
 * stops, and answers its mode, positions and lengths in the time format set. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>
#include "common.h"

int PlaySoundA(const char *name, int module, int flags)
{
    char path[4096];
    snprintf(path, sizeof path, "%s", name ? name : "");
    unix_path(path);
    if (access(path, R_OK) != 0) {
        fprintf(stderr, "winmm stand-in: PlaySoundA(%s, flags %d): no such file\n", path, flags);
        return 0;
    }
    fprintf(stderr, "winmm stand-in: PlaySoundA(%s, flags %d)\n", path, flags);
    return 1;
}

#define TRACKS 8
#define TRACK_MS 3000
#define MAX_DEVICES 8

/* Own error codes and texts. */
enum { ERR_COMMAND = 261, ERR_DEVICE = 263, ERR_OPEN = 265, ERR_KEYWORD = 259, ERR_RANGE = 282 };

static const struct { int code; const char *text; } errors[] = {
    {ERR_KEYWORD, "The command has a word that the device does not know."},
    {ERR_COMMAND, "The command is not known."},
    {ERR_DEVICE, "No device is open under that name."},
    {ERR_OPEN, "That name is already open."},
    {ERR_RANGE, "The position is outside the disc."},
};

static struct {
    char alias[64];
    int tmsf, msf;      /* time format: milliseconds unless one of these */
    int playing;
    long from, to, pos; /* milliseconds */
    struct timespec start;
} dev[MAX_DEVICES];

static long now_ms(struct timespec *since)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (t.tv_sec - since->tv_sec) * 1000 + (t.tv_nsec - since->tv_nsec) / 1000000;
}

/* Brings a playing span up to date: stopped once it has run out. */
static void update(int d)
{
    if (!dev[d].playing) return;
    dev[d].pos = dev[d].from + now_ms(&dev[d].start);
    if (dev[d].pos >= dev[d].to) {
        dev[d].pos = dev[d].to;
        dev[d].playing = 0;
    }
}

static void format_time(int d, long ms, int track_relative, char *out, size_t size)
{
    long frames = ms * 75 / 1000;
    if (dev[d].tmsf && !track_relative) {
        int t = ms / TRACK_MS;
        if (t >= TRACKS) t = TRACKS - 1;
        frames = (ms - t * TRACK_MS) * 75 / 1000;
        snprintf(out, size, "%02d:%02ld:%02ld:%02ld", t + 1, frames / 4500, frames / 75 % 60, frames % 75);
    } else if (dev[d].msf || dev[d].tmsf) {
        snprintf(out, size, "%02ld:%02ld:%02ld", frames / 4500, frames / 75 % 60, frames % 75);
    } else {
        snprintf(out, size, "%ld", ms);
    }
}

static long parse_time(int d, const char *s)
{
    int a = 0, b = 0, c = 0, e = 0, n = sscanf(s, "%d:%d:%d:%d", &a, &b, &c, &e);
    if (dev[d].tmsf) return (a - 1) * TRACK_MS + ((b * 60 + c) * 75 + (n > 3 ? e : 0)) * 1000 / 75;
    if (dev[d].msf) return ((a * 60 + b) * 75 + c) * 1000L / 75;
    return atol(s);
}

static int find(const char *alias)
{
    int d;
    for (d = 0; d < MAX_DEVICES; d++)
        if (dev[d].alias[0] && strcasecmp(dev[d].alias, alias) == 0) return d;
    return -1;
}

static const char *word(char **w, int n, int i)
{
    return i < n ? w[i] : "";
}

int mciSendStringA(const char *command, char *ret, int retlen, int callback)
{
    char buf[1024], *w[32], *save = NULL, out[256] = "";
    int n = 0, d, i;
    snprintf(buf, sizeof buf, "%s", command ? command : "");
    for (w[n] = strtok_r(buf, " \t", &save); w[n] && n < 31; w[++n] = strtok_r(NULL, " \t", &save))
        ;
    if (ret && retlen > 0) ret[0] = 0;
    if (n < 2) return ERR_COMMAND;
    if (strcasecmp(w[0], "open") == 0) {
        const char *alias = w[1];
        if (strcasecmp(w[1], "cdaudio") != 0) return ERR_DEVICE;
        for (i = 2; i < n - 1; i++)
            if (strcasecmp(w[i], "alias") == 0) alias = w[i + 1];
        if (find(alias) >= 0) return ERR_OPEN;
        for (d = 0; d < MAX_DEVICES && dev[d].alias[0]; d++)
            ;
        if (d == MAX_DEVICES) return ERR_OPEN;
        memset(&dev[d], 0, sizeof dev[d]);
        dev[d].msf = 1;
        snprintf(dev[d].alias, sizeof dev[d].alias, "%s", alias);
        return 0;
    }
    if (strcasecmp(w[1], "all") == 0 && strcasecmp(w[0], "close") == 0) {
        memset(dev, 0, sizeof dev);
        return 0;
    }
    if ((d = find(w[1])) < 0) return ERR_DEVICE;
    update(d);
    if (strcasecmp(w[0], "close") == 0) {
        dev[d].alias[0] = 0;
    } else if (strcasecmp(w[0], "stop") == 0) {
        dev[d].playing = 0;
    } else if (strcasecmp(w[0], "play") == 0) {
        dev[d].from = dev[d].pos >= TRACKS * TRACK_MS ? 0 : dev[d].pos;
        dev[d].to = TRACKS * TRACK_MS;
        for (i = 2; i < n - 1; i++) {
            if (strcasecmp(w[i], "from") == 0) dev[d].from = parse_time(d, w[i + 1]);
            if (strcasecmp(w[i], "to") == 0) dev[d].to = parse_time(d, w[i + 1]);
        }
        if (dev[d].from < 0 || dev[d].to > TRACKS * TRACK_MS || dev[d].from > dev[d].to) return ERR_RANGE;
        dev[d].pos = dev[d].from;
        dev[d].playing = 1;
        clock_gettime(CLOCK_MONOTONIC, &dev[d].start);
    } else if (strcasecmp(w[0], "set") == 0 && strcasecmp(word(w, n, 2), "time") == 0) {
        const char *f = word(w, n, 4);
        if (strcasecmp(f, "milliseconds") != 0 && strcasecmp(f, "ms") != 0 && strcasecmp(f, "msf") != 0 && strcasecmp(f, "tmsf") != 0)
            return ERR_KEYWORD;
        dev[d].msf = strcasecmp(f, "msf") == 0;
        dev[d].tmsf = strcasecmp(f, "tmsf") == 0;
    } else if (strcasecmp(w[0], "status") == 0) {
        const char *what = word(w, n, 2);
        int track = strcasecmp(word(w, n, 3), "track") == 0 ? atoi(word(w, n, 4)) : 0;
        if (track < 0 || track > TRACKS || (track == 0 && strcasecmp(word(w, n, 3), "track") == 0)) return ERR_RANGE;
        if (strcasecmp(what, "mode") == 0)
            snprintf(out, sizeof out, "%s", dev[d].playing ? "playing" : "stopped");
        else if (strcasecmp(what, "position") == 0)
            format_time(d, track ? (track - 1) * TRACK_MS : dev[d].pos, 0, out, sizeof out);
        else if (strcasecmp(what, "length") == 0)
            format_time(d, track ? TRACK_MS : TRACKS * TRACK_MS, 1, out, sizeof out);
        else if (strcasecmp(what, "number") == 0)
            snprintf(out, sizeof out, "%d", TRACKS);
        else if (strcasecmp(what, "current") == 0)
            snprintf(out, sizeof out, "%ld", (dev[d].pos < TRACKS * TRACK_MS ? dev[d].pos : TRACKS * TRACK_MS - 1) / TRACK_MS + 1);
        else
            return ERR_KEYWORD;
    } else {
        return ERR_COMMAND;
    }
    if (ret && retlen > 0) snprintf(ret, retlen, "%s", out);
    return 0;
}

int mciGetErrorStringA(int code, char *buf, int len)
{
    size_t i;
    for (i = 0; i < sizeof errors / sizeof errors[0]; i++)
        if (errors[i].code == code) {
            snprintf(buf, len, "%s", errors[i].text);
            return 1;
        }
    return 0;
}
