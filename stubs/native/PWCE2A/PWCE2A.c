/* Stands in for PWCE2A.DLL, the patch engine that applies a binary patch ("BitBackup") to the file it was made
 * from, as 012 (ApplyBitbackup) and 016 (the restore engine) call it: PwaEnableThreadMode, PwaSetThreadPriority,
 * PwaApplyPatch(patch, original, output) and PwaGetRunningStatus.
 *
 * The patch format is this project's own (examples/DiskRestoreStorage's StorageFolder.MakePatch makes one),
 * all numbers little-endian:
 *   8 bytes  "RBPATCH1"
 *   uint64   length of the output file
 *   uint64   length of the original file the patch applies to
 *   records, to the end of the file:
 *     'C' uint64 offset, uint64 count   copy count bytes of the original, from offset
 *     'D' uint64 count, count bytes      put these bytes
 * An apply runs to its end before PwaApplyPatch returns (the thread mode is taken and left aside). Its status,
 * which PwaApplyPatch returns and PwaGetRunningStatus gives on the same thread afterwards, is 100 when the output
 * is written, else negative: -1 the patch or the original can't be read, -2 the patch isn't of this format or is
 * damaged, -3 it doesn't fit the original (another length, or a copy beyond its end), -4 the output can't be
 * written. A failed apply leaves no output. Paths joined with '\' are taken as this system's '/' paths. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define DONE 100
#define ERR_READ (-1)
#define ERR_FORMAT (-2)
#define ERR_ORIGINAL (-3)
#define ERR_WRITE (-4)

static __thread int64_t status;

void PwaEnableThreadMode(int64_t enable) { (void)enable; }

int64_t PwaSetThreadPriority(int64_t priority) { (void)priority; return 0; }

int64_t PwaGetRunningStatus(void) { return status; }

/* A path as this system writes it: each '\\' a '/'. */
static char *local_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static int read_u64(FILE *f, uint64_t *v)
{
    unsigned char b[8];
    int i;
    if (fread(b, 1, 8, f) != 8) return 0;
    *v = 0;
    for (i = 7; i >= 0; i--) *v = (*v << 8) | b[i];
    return 1;
}

static int copy_bytes(FILE *from, FILE *to, uint64_t count)
{
    char buf[65536];
    while (count > 0) {
        size_t n = count < sizeof buf ? (size_t)count : sizeof buf;
        if (fread(buf, 1, n, from) != n) return 0;
        if (fwrite(buf, 1, n, to) != n) return -1;
        count -= n;
    }
    return 1;
}

static int64_t apply(FILE *patch, FILE *orig, FILE *out)
{
    char magic[8];
    uint64_t outlen, origlen, written = 0, a, b;
    long origsize;
    int op, r;
    if (fread(magic, 1, 8, patch) != 8 || memcmp(magic, "RBPATCH1", 8) != 0) return ERR_FORMAT;
    if (!read_u64(patch, &outlen) || !read_u64(patch, &origlen)) return ERR_FORMAT;
    if (fseek(orig, 0, SEEK_END) != 0 || (origsize = ftell(orig)) < 0) return ERR_READ;
    if ((uint64_t)origsize != origlen) return ERR_ORIGINAL;
    while ((op = fgetc(patch)) != EOF) {
        if (op == 'C') {
            if (!read_u64(patch, &a) || !read_u64(patch, &b)) return ERR_FORMAT;
            if (a > origlen || b > origlen - a) return ERR_ORIGINAL;
            if (fseek(orig, (long)a, SEEK_SET) != 0) return ERR_READ;
            r = copy_bytes(orig, out, b);
        } else if (op == 'D') {
            if (!read_u64(patch, &b)) return ERR_FORMAT;
            r = copy_bytes(patch, out, b);
            if (r == 0) return ERR_FORMAT;
        } else
            return ERR_FORMAT;
        if (r == 0) return ERR_READ;
        if (r < 0) return ERR_WRITE;
        written += b;
    }
    return written == outlen ? DONE : ERR_FORMAT;
}

int64_t PwaApplyPatch(const char *patch_path, const char *original_path, const char *output_path)
{
    char *pp = local_path(patch_path), *op = local_path(original_path), *outp = local_path(output_path);
    FILE *patch = fopen(pp, "rb"), *orig = fopen(op, "rb"), *out;
    if (!patch || !orig) {
        status = ERR_READ;
    } else if (!(out = fopen(outp, "wb"))) {
        status = ERR_WRITE;
    } else {
        status = apply(patch, orig, out);
        if (fclose(out) != 0 && status == DONE) status = ERR_WRITE;
        if (status != DONE) remove(outp);
    }
    if (patch) fclose(patch);
    if (orig) fclose(orig);
    free(pp);
    free(op);
    free(outp);
    return status;
}
