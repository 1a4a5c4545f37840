/*
 * Stand-in for the PC's CD-ROM drive as the programs' DriveInfo sees it (DriveInfo.GetDrives,
 * Environment.GetLogicalDrives, DriveInfo.DriveType, TotalSize, IsReady).
 *
 * On Windows the drive is a letter of type CDRom. Mono on Linux lists the mount points of
 * /proc/self/mountinfo as drives and types each one by statfs(); only an iso9660/udf mount is a
 * CD-ROM. Loaded with LD_PRELOAD (build.sh, start.sh), this library makes the folder CDROM_MOUNT
 * (default "/media/E:", made if missing) such a mount while DVD_DRIVE_IMAGE names the drive's
 * image file: it adds the folder to mountinfo as an iso9660 mount and answers statfs/statvfs for
 * it, read-only, with the image's size. Every other path goes to libc. The folder's name ends in
 * a drive letter, so the raw path the program builds from it ("\\.\" + name) is a drive path
 * for kernel32's stand-in (native/kernel32/device.c), which reads the image and answers the
 * drive's control codes. Folders named like a drive ("D:") in the current folder are listed the
 * same way: images the ImagXTract stand-in (stubs/bin/imagXtract) mounted there.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <dlfcn.h>
#include <limits.h>
#include <fcntl.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <sys/statfs.h>
#include <sys/statvfs.h>
#include <unistd.h>

#define ISOFS_SUPER_MAGIC 0x9660
#define SECTOR 2048

/* The drive's folder, or NULL while no image is set. */
static const char *drive_folder(void)
{
    const char *mount = getenv("CDROM_MOUNT");
    if (getenv("DVD_DRIVE_IMAGE") == NULL || *getenv("DVD_DRIVE_IMAGE") == 0)
        return NULL;
    return mount && *mount ? mount : "/media/E:";
}

/* True for a name like "D:": a drive ImagXTract mounted in the current folder. */
static int is_letter(const char *name)
{
    return name[0] >= 'A' && name[0] <= 'Z' && name[1] == ':' && name[2] == 0;
}

/* True when path names the drive's folder (a trailing '/' allowed); *blocks gets its size. */
static int is_drive(const char *path, unsigned long long *blocks)
{
    const char *folder = drive_folder(), *name = strrchr(path, '/');
    char here[PATH_MAX], there[PATH_MAX];
    size_t n;
    struct stat st;

    *blocks = 0;
    if (name && is_letter(name + 1) && realpath(".", here) && realpath(path, there)
        && strlen(there) == strlen(here) + 3 && strncmp(there, here, strlen(here)) == 0)
        return 1;
    if (folder == NULL)
        return 0;
    n = strlen(folder);
    while (n > 1 && folder[n - 1] == '/')
        n--;
    if (strncmp(path, folder, n) != 0 || (path[n] != 0 && strcmp(path + n, "/") != 0))
        return 0;
    if (stat(getenv("DVD_DRIVE_IMAGE"), &st) == 0)
        *blocks = (st.st_size + SECTOR - 1) / SECTOR;
    return 1;
}

/* One mountinfo line showing folder as an iso9660 mount (space, tab, newline and '\\' escaped). */
static void add_mount(int out, const char *folder)
{
    const char *c;

    dprintf(out, "9660 1 11:0 / ");
    for (c = folder; *c; c++)
        dprintf(out, strchr(" \t\n\\", *c) ? "\\%03o" : "%c", *c);
    dprintf(out, " ro,relatime - iso9660 /dev/sr0 ro\n");
}

int open(const char *path, int flags, ...)
{
    static int (*real_open)(const char *, int, ...);
    const char *folder = drive_folder();
    mode_t mode = 0;
    int in, out;
    char buf[4096], there[PATH_MAX];
    const char *c;
    ssize_t got;
    DIR *dir;
    struct dirent *entry;

    if ((flags & O_CREAT) || (flags & O_TMPFILE) == O_TMPFILE) {
        va_list ap;
        va_start(ap, flags);
        mode = va_arg(ap, int);
        va_end(ap);
    }
    if (real_open == NULL)
        real_open = (int (*)(const char *, int, ...))dlsym(RTLD_NEXT, "open");
    if (strcmp(path, "/proc/self/mountinfo") != 0)
        return real_open(path, flags, mode);

    /* The mount table as it is, plus a line for the drive and for each mounted image. */
    in = real_open(path, flags);
    if (in < 0 || (out = memfd_create("mountinfo", 0)) < 0)
        return in;
    while ((got = read(in, buf, sizeof buf)) > 0)
        if (write(out, buf, got) != got)
            break;
    close(in);
    if (folder) {
        for (c = strchr(folder + 1, '/'); c; c = strchr(c + 1, '/')) {
            snprintf(there, sizeof there, "%.*s", (int)(c - folder), folder);
            mkdir(there, 0755);
        }
        mkdir(folder, 0755);
        add_mount(out, folder);
    }
    if ((dir = opendir(".")) != NULL) {
        while ((entry = readdir(dir)) != NULL)
            if (is_letter(entry->d_name) && realpath(entry->d_name, there) && (!folder || strcmp(there, folder)))
                add_mount(out, there);
        closedir(dir);
    }
    lseek(out, 0, SEEK_SET);
    return out;
}

int statfs(const char *path, struct statfs *buf)
{
    static int (*real_statfs)(const char *, struct statfs *);
    unsigned long long blocks;

    if (real_statfs == NULL)
        real_statfs = (int (*)(const char *, struct statfs *))dlsym(RTLD_NEXT, "statfs");
    if (!is_drive(path, &blocks))
        return real_statfs(path, buf);
    memset(buf, 0, sizeof *buf);
    buf->f_type = ISOFS_SUPER_MAGIC;
    buf->f_bsize = buf->f_frsize = SECTOR;
    buf->f_blocks = blocks;
    buf->f_namelen = 255;
    buf->f_flags = ST_RDONLY;
    return 0;
}

int statvfs(const char *path, struct statvfs *buf)
{
    static int (*real_statvfs)(const char *, struct statvfs *);
    unsigned long long blocks;

    if (real_statvfs == NULL)
        real_statvfs = (int (*)(const char *, struct statvfs *))dlsym(RTLD_NEXT, "statvfs");
    if (!is_drive(path, &blocks))
        return real_statvfs(path, buf);
    memset(buf, 0, sizeof *buf);
    buf->f_bsize = buf->f_frsize = SECTOR;
    buf->f_blocks = blocks;
    buf->f_namemax = 255;
    buf->f_flag = ST_RDONLY;
    return 0;
}
