/* Stand-in for pieceif.dll, the USB link to the handheld device: a plain device with its memory,
 * a 128x88 LCD of four grey levels, a file system folder, ports, a wave queue and keys.
 * PIECE_LCD   the image (PGM) that a paint writes; default piece_lcd.pgm
 * PIECE_KEYS  a file or pipe of key codes, one a line (0x20 enter ...); default piece_keys
 * PIECE_DIR   the folder that stands for the device's file system; default piece_fs
 * VBPiece.dll.config maps the decorated names that VBPiece calls to these functions. */
#include <fcntl.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <sys/stat.h>
#include "common.h"

#define MEM_SIZE 0x200000
#define VBUFF 0x100000
#define LCD_W 128
#define LCD_H 88
#define WAVE_MS 200 /* one block of 3200 samples */

static unsigned char mem[MEM_SIZE];
static unsigned char ports[256];
static unsigned char pending[256][3];
static int npending, srf_sent, keys_fd = -1, queued;
static char keys_line[64], keys_path[4096];
static struct timespec wave_end;

static const char *setting(const char *name, const char *def)
{
    const char *v = getenv(name);
    return v && *v ? v : def;
}

static void push(int a, int b)
{
    if (npending == 256) return;
    pending[npending][0] = a;
    pending[npending][1] = b;
    pending[npending][2] = 0;
    npending++;
}

/* New key codes from the key file or pipe become pending "1,key" packets. */
static void read_keys(void)
{
    char c;
    size_t l;
    const char *path = setting("PIECE_KEYS", "piece_keys");
    if (keys_fd < 0 || strcmp(path, keys_path) != 0) {
        if (keys_fd >= 0) close(keys_fd);
        snprintf(keys_path, sizeof keys_path, "%s", path);
        keys_line[0] = 0;
        keys_fd = open(path, O_RDONLY | O_NONBLOCK);
    }
    while (keys_fd >= 0 && read(keys_fd, &c, 1) == 1) {
        l = strlen(keys_line);
        if (c != '\n' && l < sizeof keys_line - 1) {
            keys_line[l] = c;
            keys_line[l + 1] = 0;
        } else if (c == '\n') {
            if (*keys_line) push(1, strtol(keys_line, NULL, 0));
            keys_line[0] = 0;
        }
    }
}

static void write_lcd(void)
{
    const char *path = setting("PIECE_LCD", "piece_lcd.pgm");
    char tmp[4096];
    FILE *f;
    snprintf(tmp, sizeof tmp, "%s.tmp", path);
    if (!(f = fopen(tmp, "wb"))) return;
    fprintf(f, "P5\n%d %d\n3\n", LCD_W, LCD_H);
    /* Level 0 is white and 3 black; PGM counts from black. */
    for (int i = 0; i < LCD_W * LCD_H; i++) fputc(3 - (mem[VBUFF + i] & 3), f);
    fclose(f);
    rename(tmp, path);
}

/* Blocks still waiting to play. */
static int wave_queue(void)
{
    struct timespec t;
    long left;
    clock_gettime(CLOCK_MONOTONIC, &t);
    left = (wave_end.tv_sec - t.tv_sec) * 1000 + (wave_end.tv_nsec - t.tv_nsec) / 1000000;
    return left > 0 ? (left + WAVE_MS - 1) / WAVE_MS : 0;
}

int ismInitEx(int devno, int waitn) { return 0; }
int ismExitEx(int devno) { return 0; }
int ismSelect(int devno) { return 0; }
int ismUCClose(void) { return 0; }

int ismUCOpen(unsigned char *pucs)
{
    memset(pucs, 0, 28);
    return 0;
}

/* Status byte 1 tells that the device has a packet to send. */
int ismUCGetStat(unsigned char *pucs)
{
    read_keys();
    memset(pucs, 0, 28);
    pucs[1] = npending > 0;
    return 0;
}

int ismUCRead(unsigned char *buf, int len)
{
    memset(buf, 0, len);
    if (srf_sent) {
        /* The first answer of the USB program: the video buffer address in decimal. */
        char adr[16];
        snprintf(adr, sizeof adr, "%d", VBUFF);
        memcpy(buf, adr, strlen(adr) < (size_t)len ? strlen(adr) : (size_t)len);
        srf_sent = 0;
        return 0;
    }
    if (npending == 0) return 0;
    memcpy(buf, pending[0], len < 3 ? len : 3);
    memmove(pending[0], pending[1], --npending * 3);
    return 0;
}

/* Commands: 1 paint, 2 port set-up, 3 port read (answered "3,value"), 4 port write, 0xFE end. */
int ismUCWrite(unsigned char *buf, int len)
{
    switch (buf[0]) {
    case 1: write_lcd(); break;
    case 3: push(3, ports[buf[1]]); break;
    case 4: ports[buf[1]] = buf[2]; break;
    }
    return 0;
}

int ismWriteMem(unsigned char *buf, int adrs, int len)
{
    if (adrs < 0 || len < 0 || adrs + len > MEM_SIZE) return -1;
    memcpy(mem + adrs, buf, len);
    return 0;
}

int ismWriteSrfFile(const char *file, int run)
{
    char path[4096];
    snprintf(path, sizeof path, "%s", file ? file : "");
    unix_path(path);
    if (access(path, R_OK) != 0) return -1;
    srf_sent = 1;
    return 0;
}

int ismPFFSWrite(const char *pce_name, const char *pc_name)
{
    char from[4096], to[4096], buf[8192];
    const char *dir = setting("PIECE_DIR", "piece_fs");
    FILE *in, *out;
    size_t n;
    snprintf(from, sizeof from, "%s", pc_name);
    unix_path(from);
    mkdir(dir, 0777);
    snprintf(to, sizeof to, "%s/%s", dir, pce_name);
    if (!(in = fopen(from, "rb"))) return -1;
    if (!(out = fopen(to, "wb"))) {
        fclose(in);
        return -1;
    }
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
    fclose(in);
    return fclose(out) == 0 ? 0 : -1;
}

/* Command 7 queues the wave block whose header is at the address given. */
int ismCmdW(unsigned char *p1, int len1, unsigned char *p2, int len2)
{
    if (len1 < 1 || p1[0] != 7) return -1;
    if (wave_queue() == 0) clock_gettime(CLOCK_MONOTONIC, &wave_end);
    wave_end.tv_nsec += WAVE_MS * 1000000L;
    wave_end.tv_sec += wave_end.tv_nsec / 1000000000;
    wave_end.tv_nsec %= 1000000000;
    queued++;
    fprintf(stderr, "pieceif stand-in: wave block %d queued\n", queued);
    return 0;
}

/* Command 6 answers the number of blocks still queued on the channel. */
int ismCmdR(unsigned char *p1, int len1, unsigned char *p2, int len2)
{
    int q;
    if (len1 < 1 || p1[0] != 6) return -1;
    q = wave_queue();
    if (len2 > 0) p2[0] = q & 0xff;
    if (len2 > 1) p2[1] = q >> 8;
    return 0;
}
