/*
 * Stands in for hhctrl.ocx, the HTML Help control, whose HtmlHelpA ZALBEREX (modHtmlHelp.vb) calls from
 * ShowHelp with the help file beside the program. ZALBEREX.exe.config maps "hhctrl.ocx" to this
 * libhhctrl.so. Only HH_DISPLAY_TOPIC (0) is served: when the named file exists (the Windows separator
 * "\" read as "/") it is shown by the help viewer hh (stubs/bin/hh, standing in for hh.exe), started on
 * its own, and the answer is the viewer's process id in place of its window handle; a missing file, or
 * any other command, answers 0.
 */
#include <limits.h>
#include <stdint.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

#define HH_DISPLAY_TOPIC 0

int32_t HtmlHelpA(int32_t hwndCaller, const char *pszFile, int32_t uCommand, int32_t dwData)
{
    struct stat st;
    char file[PATH_MAX], *c;
    int fd[2];
    pid_t child, viewer = 0;
    (void)hwndCaller; (void)dwData;
    if (uCommand != HH_DISPLAY_TOPIC || !pszFile || strlen(pszFile) >= sizeof file) return 0;
    for (c = strcpy(file, pszFile); *c; c++)
        if (*c == '\\') *c = '/';
    if (stat(file, &st) != 0 || pipe(fd) != 0) return 0;
    /* The viewer is started by a child that exits at once, so it never waits on this program. */
    child = fork();
    if (child == 0) {
        pid_t v = fork();
        if (v == 0) {
            close(fd[0]); close(fd[1]);
            execlp("hh", "hh", file, (char *)NULL);
            _exit(127);
        }
        if (write(fd[1], &v, sizeof v) != sizeof v) _exit(1);
        _exit(0);
    }
    close(fd[1]);
    if (child > 0) {
        if (read(fd[0], &viewer, sizeof viewer) != sizeof viewer || viewer < 0) viewer = 0;
        waitpid(child, NULL, 0);
    }
    close(fd[0]);
    return (int32_t)viewer;
}
