/*
 * Stands in for CreateFile, DeviceIoControl and CloseHandle of kernel32.dll as DVD_Protection calls
 * them (DiskLib/DeviceIO.cs, DVD_Protection/DeviceControl.cs, DiskManagement/IoCtl.cs,
 * DVD_Protection/DriveInfoEjectLoadExtensions.cs), and for the optical drive they talk to.
 * The drive is an image file named by the environment variable DVD_DRIVE_IMAGE: CreateFile opens it
 * for a drive's raw path ("\\.\X:"), and DeviceIoControl answers the control codes the program sends
 * (disk length, CD-ROM speed, SCSI pass-through) from the image's size and the tray's state.
 * An empty image is a blank disc. DVD_DRIVE_PROFILE (hex MMC profile, e.g. 43 for BD-RE) names the
 * disc's kind; without it the kind follows the size (blank DVD-R, DVD-ROM, or BD-ROM above 8.5 GB).
 * Handles are Mono's own file handles (opened through Mono's System.IO.MonoIO), so FileStream and
 * SafeFileHandle take them as they take kernel32 handles on Windows. Errors are Win32 codes in errno,
 * which Mono hands to Marshal.GetLastWin32Error.
 */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define OPEN_EXISTING 3
#define INVALID_HANDLE_VALUE ((void *)(intptr_t)-1)
#define ERROR_INVALID_FUNCTION 1
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_NOT_READY 21
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define IOCTL_DISK_GET_LENGTH_INFO 0x0007405Cu
#define IOCTL_CDROM_SET_SPEED 0x00024060u
#define IOCTL_SCSI_PASS_THROUGH_DIRECT 0x0004D014u
#define SECTOR 2048

/* Mono's embedding API, exported by the mono executable that loads this library. */
void *mono_get_corlib(void);
void *mono_domain_get(void);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_method_desc_new(const char *name, int include_namespace);
void *mono_method_desc_search_in_class(void *desc, void *klass);
void mono_method_desc_free(void *desc);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
void *mono_string_new(void *domain, const char *text);
void *mono_object_unbox(void *obj);

static void *monoio(const char *signature)
{
    void *desc = mono_method_desc_new(signature, 1);
    void *method = mono_method_desc_search_in_class(desc, mono_class_from_name(mono_get_corlib(), "System.IO", "MonoIO"));
    mono_method_desc_free(desc);
    return method;
}

/* The drive's state: the tray (opened by START STOP UNIT) and the PREVENT bit. */
static int tray_open, prevent_removal;

static int is_drive_path(const char *name)
{
    size_t n = strlen(name);
    return n > 5 && strncmp(name, "\\\\.\\", 4) == 0 && name[n - 1] == ':';
}

/* The image when the handle is open on it, else NULL. */
static const char *drive_image(void *handle, struct stat *st)
{
    const char *image = getenv("DVD_DRIVE_IMAGE");
    struct stat own;
    if (!image || !*image || stat(image, st) != 0 || fstat((int)(intptr_t)handle, &own) != 0) return NULL;
    return own.st_dev == st->st_dev && own.st_ino == st->st_ino ? image : NULL;
}

void *CreateFile(const char *name, uint32_t access, uint32_t share, void *security, uint32_t disposition, uint32_t flags, void *template_file)
{
    static void *open_method;
    const char *path = name;
    int32_t mode = (int32_t)disposition, file_access, file_share = (int32_t)(share & 7), options = 0, error = 0;
    void *args[6], *exc = NULL, *result;
    (void)security; (void)flags; (void)template_file;
    if (!name) { errno = ERROR_INVALID_PARAMETER; return INVALID_HANDLE_VALUE; }
    if (is_drive_path(name)) {
        path = getenv("DVD_DRIVE_IMAGE");
        mode = OPEN_EXISTING;
        if (!path || !*path) { errno = ERROR_FILE_NOT_FOUND; return INVALID_HANDLE_VALUE; }
    }
    /* FileMode, FileAccess and FileShare have the Win32 numbers; access 0 (query only) reads. */
    file_access = ((access & GENERIC_READ) ? 1 : 0) | ((access & GENERIC_WRITE) ? 2 : 0);
    if (!file_access) file_access = 1;
    if (!open_method) open_method = monoio("System.IO.MonoIO:Open(string,System.IO.FileMode,System.IO.FileAccess,System.IO.FileShare,System.IO.FileOptions,System.IO.MonoIOError&)");
    args[0] = mono_string_new(mono_domain_get(), path);
    args[1] = &mode; args[2] = &file_access; args[3] = &file_share; args[4] = &options; args[5] = &error;
    result = mono_runtime_invoke(open_method, NULL, args, &exc);
    if (exc || !result) { errno = ERROR_INVALID_PARAMETER; return INVALID_HANDLE_VALUE; }
    errno = error;
    return *(void **)mono_object_unbox(result);
}

int32_t CloseHandle(void *handle)
{
    static void *close_method;
    int32_t error = 0;
    void *args[2] = { &handle, &error }, *exc = NULL, *result;
    if (!close_method) close_method = monoio("System.IO.MonoIO:Close(intptr,System.IO.MonoIOError&)");
    result = mono_runtime_invoke(close_method, NULL, args, &exc);
    errno = error;
    return !exc && result && *(uint8_t *)mono_object_unbox(result);
}

/* SCSI_PASS_THROUGH_DIRECT as ntddscsi.h lays it out. */
struct sptd {
    uint16_t Length;
    uint8_t ScsiStatus, PathId, TargetId, Lun, CdbLength, SenseInfoLength, DataIn;
    uint32_t DataTransferLength, TimeOutValue;
    uint8_t *DataBuffer;
    uint32_t SenseInfoOffset;
    uint8_t Cdb[16];
};

static void put32(uint8_t *p, uint32_t v) { p[0] = v >> 24; p[1] = v >> 16; p[2] = v >> 8; p[3] = v; }

static int is_rewritable(int profile) { return profile == 0x13 || profile == 0x14 || profile == 0x1A || profile == 0x43; }

/* Runs one MMC command on the drive and sets its SCSI status; sense goes after the struct. */
static void scsi(struct sptd *p, uint8_t *buffer, uint32_t size, const struct stat *st)
{
    uint8_t data[36] = { 0 }, *cdb = p->Cdb, key = 0, asc = 0, ascq = 0;
    uint32_t len = 0, alloc = 0, blocks = (uint32_t)((st->st_size + SECTOR - 1) / SECTOR);
    const char *setting = getenv("DVD_DRIVE_PROFILE");
    int present = !tray_open, blank = st->st_size == 0, profile;
    if (setting && *setting) profile = (int)strtol(setting, NULL, 16);
    else profile = blank ? 0x11 : st->st_size > 4173824LL * SECTOR ? 0x40 : 0x10;
    if (blank || is_rewritable(profile)) blocks = profile >= 0x40 ? 12219392 : (profile == 0x15 || profile == 0x16 || profile == 0x2B) ? 4173824 : 2295104;
    switch (cdb[0]) {
    case 0x00: /* TEST UNIT READY */
        if (!present) { key = 2; asc = 0x3A; ascq = 2; }
        break;
    case 0x1B: /* START STOP UNIT: LoEj with Start loads, without it ejects */
        if (cdb[4] & 2) {
            if (!(cdb[4] & 1) && prevent_removal) { key = 5; asc = 0x53; ascq = 2; }
            else tray_open = !(cdb[4] & 1);
        }
        break;
    case 0x1E: /* PREVENT ALLOW MEDIUM REMOVAL */
        prevent_removal = cdb[4] & 1;
        break;
    case 0x23: /* READ FORMAT CAPACITIES: one current/maximum descriptor */
        if (!present) { key = 2; asc = 0x3A; ascq = 2; break; }
        alloc = cdb[7] << 8 | cdb[8];
        data[3] = 8;
        put32(data + 4, blocks);
        put32(data + 8, SECTOR);
        data[8] = blank ? 1 : 2; /* unformatted or formatted media */
        len = 12;
        break;
    case 0x46: /* GET CONFIGURATION: header with the current profile, then the profile list */
        alloc = cdb[7] << 8 | cdb[8];
        put32(data, present ? 12 : 8);
        if (present) { data[6] = profile >> 8; data[7] = profile; }
        data[10] = 3; /* persistent, current */
        if (present) { data[11] = 4; data[12] = profile >> 8; data[13] = profile; data[14] = 1; }
        len = present ? 16 : 12;
        break;
    case 0x51: /* READ DISC INFORMATION: blank disc empty, written disc complete */
        if (!present) { key = 2; asc = 0x3A; ascq = 2; break; }
        alloc = cdb[7] << 8 | cdb[8];
        data[1] = 32;
        data[2] = (is_rewritable(profile) ? 0x10 : 0) | (blank ? 0 : 0x0E);
        data[3] = data[4] = data[5] = data[6] = 1;
        data[7] = 0x20;
        len = 34;
        break;
    default:
        key = 5; asc = 0x20;
    }
    if (len > alloc) len = alloc;
    if (len > p->DataTransferLength) len = p->DataTransferLength;
    if (len) memcpy(p->DataBuffer, data, len);
    p->DataTransferLength = len;
    p->ScsiStatus = key ? 2 : 0;
    if (key && p->SenseInfoLength >= 14 && p->SenseInfoOffset + 14 <= size) {
        uint8_t *sense = buffer + p->SenseInfoOffset;
        memset(sense, 0, p->SenseInfoLength < size - p->SenseInfoOffset ? p->SenseInfoLength : size - p->SenseInfoOffset);
        sense[0] = 0x70; sense[2] = key; sense[7] = 10; sense[12] = asc; sense[13] = ascq;
    }
}

int32_t DeviceIoControl(void *handle, uint32_t code, void *in, uint32_t in_size, void *out, uint32_t out_size, uint32_t *returned, void *overlapped)
{
    struct stat st;
    uint32_t done = 0;
    (void)overlapped;
    if (!drive_image(handle, &st)) { errno = ERROR_INVALID_FUNCTION; return 0; }
    switch (code) {
    case IOCTL_DISK_GET_LENGTH_INFO:
        if (out_size < 8) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
        if (tray_open) { errno = ERROR_NOT_READY; return 0; }
        *(int64_t *)out = st.st_size;
        done = 8;
        break;
    case IOCTL_CDROM_SET_SPEED: /* only CdromSetSpeed; an image reads at one speed */
        if (in_size < 12 || *(uint32_t *)in != 0) { errno = ERROR_INVALID_PARAMETER; return 0; }
        break;
    case IOCTL_SCSI_PASS_THROUGH_DIRECT:
        if (in_size < sizeof(struct sptd) || out_size < sizeof(struct sptd) || ((struct sptd *)in)->Length != sizeof(struct sptd)
            || ((struct sptd *)in)->CdbLength > 16) { errno = ERROR_INVALID_PARAMETER; return 0; }
        if (out != in) memmove(out, in, sizeof(struct sptd));
        scsi(out, out, out_size, &st);
        done = out_size;
        break;
    default:
        errno = ERROR_INVALID_FUNCTION;
        return 0;
    }
    if (returned) *returned = done;
    errno = 0;
    return 1;
}
