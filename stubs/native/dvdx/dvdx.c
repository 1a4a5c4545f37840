/*
 * Stands in for dvdx.dll, the native conversion engine that ZALBEREX (src/ZALBEREX/modZALBEREX.vb)
 * declares; Mono loads this libdvdx.so for "dvdx.dll". Only the members the program calls are here.
 * It works on the image it is given: the check reads the ISO 9660 volume descriptor at sector 16,
 * the conversion copies the image in pieces on a worker thread and ends it with a sector holding
 * this engine's mark, which the check then knows as already protected, followed by the layer break
 * vcp_dvdx was given, as decimal text.
 * The dongle (dvdx_dong_offset) is a licence device: this stand-in has none and always refuses.
 */
#include <limits.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define SECTOR 2048
#define MAX_JOBS 1024
#define RESULT_STILL_ACTIVE (-1)
#define RESULT_ABORTED 0xFFFF

static const char mark[] = "DVDX STAND-IN PROTECTED IMAGE";

struct job {
    char in[PATH_MAX], out[PATH_MAX];
    int layer_break;
    volatile int progress, result, abort;
};

static struct job jobs[MAX_JOBS];
static unsigned num_jobs;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

int dvdx_version(uint32_t *v1, uint32_t *v2, uint32_t *v3, uint32_t *v4)
{
    *v1 = 1; *v2 = 0; *v3 = 0; *v4 = 0;
    return 0;
}

/* 0 ok, 1 can't open, 4 can't read, 7 no ISO 9660 volume, 15 already carries the mark. */
static int check_image(const char *path, int64_t *size)
{
    char buf[SECTOR];
    struct stat st = { 0 };
    int rv = 0;
    FILE *f = fopen(path, "rb");
    if (!f) return 1;
    if (fstat(fileno(f), &st) != 0 || fseek(f, 16 * SECTOR, SEEK_SET) != 0 || fread(buf, 1, SECTOR, f) != SECTOR)
        rv = 4;
    else if (memcmp(buf + 1, "CD001", 5) != 0)
        rv = 7;
    else if (st.st_size >= 18 * SECTOR && fseek(f, st.st_size - SECTOR, SEEK_SET) == 0
             && fread(buf, 1, SECTOR, f) == SECTOR && memcmp(buf, mark, sizeof mark) == 0)
        rv = 15;
    fclose(f);
    if (size) *size = st.st_size;
    return rv;
}

int dvdx_check(const char *infile)
{
    return check_image(infile, NULL);
}

/* The output is the image padded to whole sectors plus one sector for the mark. */
int dvdx_size(const char *infile, int64_t *newSize)
{
    int64_t size = 0;
    int rv;
    if (!newSize) return 2;
    rv = check_image(infile, &size);
    if (rv == 0) *newSize = (size + SECTOR - 1) / SECTOR * SECTOR + SECTOR;
    return rv;
}

static void *worker(void *arg)
{
    struct job *j = arg;
    char buf[SECTOR], *piece;
    int64_t size = 0, done = 0, step;
    FILE *in, *out;
    int rv = check_image(j->in, &size);

    if (rv != 0) { j->result = rv; j->progress = 101; return NULL; }
    in = fopen(j->in, "rb");
    if (!in) { j->result = 1; j->progress = 101; return NULL; }
    out = fopen(j->out, "wb");
    if (!out) { fclose(in); j->result = 2; j->progress = 101; return NULL; }
    /* About a hundred pieces of whole sectors, so progress moves a percent at a time. */
    step = (size / 100 + SECTOR - 1) / SECTOR * SECTOR;
    if (step < SECTOR) step = SECTOR;
    piece = calloc(1, step);
    rv = piece ? 0 : 3;
    while (rv == 0 && done < size) {
        size_t want = (size_t)(size - done < step ? size - done : step), got;
        if (j->abort) { rv = RESULT_ABORTED; break; }
        got = fread(piece, 1, want, in);
        if (got != want) { rv = 4; break; }
        if (got % SECTOR) { memset(piece + got, 0, SECTOR - got % SECTOR); got += SECTOR - got % SECTOR; }
        if (fwrite(piece, 1, got, out) != got) { rv = 10; break; }
        done += want;
        j->progress = (int)(done * 100 / size);
    }
    memset(buf, 0, sizeof buf);
    memcpy(buf, mark, sizeof mark);
    snprintf(buf + sizeof mark, SECTOR - sizeof mark, "%d", j->layer_break);
    if (rv == 0 && fwrite(buf, 1, SECTOR, out) != SECTOR) rv = 10;
    if (fclose(out) != 0 && rv == 0) rv = 10;
    fclose(in);
    free(piece);
    j->result = rv;
    j->progress = 101;
    return NULL;
}

int vcp_dvdx(const char *inFile, int layerBreak, const char *outFile, uint32_t *threadNum)
{
    pthread_t t;
    struct job *j;
    if (strlen(inFile) >= PATH_MAX) return 1;
    if (strlen(outFile) >= PATH_MAX) return 2;
    pthread_mutex_lock(&lock);
    if (num_jobs == MAX_JOBS) { pthread_mutex_unlock(&lock); return 3; }
    j = &jobs[num_jobs];
    strcpy(j->in, inFile);
    strcpy(j->out, outFile);
    j->layer_break = layerBreak;
    j->progress = 0;
    j->result = RESULT_STILL_ACTIVE;
    j->abort = 0;
    if (pthread_create(&t, NULL, worker, j) != 0) { pthread_mutex_unlock(&lock); return 3; }
    pthread_detach(t);
    *threadNum = ++num_jobs;
    pthread_mutex_unlock(&lock);
    return 0;
}

static struct job *find(uint32_t threadNum)
{
    return threadNum >= 1 && threadNum <= num_jobs ? &jobs[threadNum - 1] : NULL;
}

int dvdx_progress(uint32_t threadNum)
{
    struct job *j = find(threadNum);
    return j ? j->progress : 101;
}

int dvdx_result(uint32_t threadNum)
{
    struct job *j = find(threadNum);
    return j ? j->result : RESULT_STILL_ACTIVE;
}

/* 0 stopped, 1 already finished, 2 no such thread. Waits until the worker has stopped. */
int dvdx_abort(uint32_t threadNum)
{
    struct job *j = find(threadNum);
    if (!j) return 2;
    if (j->progress == 101) return 1;
    j->abort = 1;
    while (j->progress != 101) usleep(1000);
    return 0;
}

/* The dongle can't be read: there is none. */
int dvdx_dong_offset(int n)
{
    (void)n;
    return -2;
}
