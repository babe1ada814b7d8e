/* Stand-in for the analyzer hardware: opens a pseudo-terminal, links it as the given name (such
   as COM3 in the program's working folder) and sends frames of N bytes, one byte a band, taken
   from its input, one frame a line of N numbers. A frame goes out every 30 ms, so the pause
   between frames is longer than AnalyzerReader's gap and a frame comes well within its cycle.
   It repeats its input until stopped.   usage: analyzer LINK N < frames */
#define _DEFAULT_SOURCE
#define _XOPEN_SOURCE 600
#include <fcntl.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

static const char *link_name;

static void stop(int signal)
{
    unlink(link_name);
    _exit(0);
}

int main(int argc, char **argv)
{
    unsigned char *frames = NULL;
    int bins, count = 0, master, device, i, queued;
    char line[1024];
    struct termios raw;
    struct timespec period = {0, 30 * 1000000};

    if (argc != 3 || (bins = atoi(argv[2])) <= 0) {
        fprintf(stderr, "usage: %s LINK N < frames\n", argv[0]);
        return 2;
    }
    while (fgets(line, sizeof line, stdin)) {
        char *next = line;
        frames = realloc(frames, (size_t)(count + 1) * bins);
        for (i = 0; i < bins; i++) frames[count * bins + i] = (unsigned char)strtol(next, &next, 0);
        count++;
    }
    if (count == 0) return 2;

    master = posix_openpt(O_RDWR | O_NOCTTY);
    if (master < 0 || grantpt(master) || unlockpt(master)) return 1;
    /* Held open so that the terminal stays up between the program's opens, in raw mode. */
    device = open(ptsname(master), O_RDWR | O_NOCTTY);
    tcgetattr(device, &raw);
    cfmakeraw(&raw);
    tcsetattr(device, TCSANOW, &raw);

    link_name = argv[1];
    unlink(link_name);
    if (symlink(ptsname(master), link_name)) return 1;
    signal(SIGINT, stop);
    signal(SIGTERM, stop);

    for (i = 0;; i = (i + 1) % count) {
        /* Frames nobody reads are dropped, so a reader starts on fresh ones. */
        if (ioctl(device, FIONREAD, &queued) == 0 && queued > 2 * bins) tcflush(device, TCIFLUSH);
        if (write(master, frames + i * bins, bins) < 0) return 1;
        nanosleep(&period, NULL);
    }
}
