/*
 * Stand-in for the few kernel32.dll functions the program declares (clsFile.vb, clsSftp.vb), which
 * Mono cannot bind on Linux. Built with gcc as libkernel32.so beside the exe, where Mono finds it.
 * Strings arrive as UTF-8 and paths with backslashes. A process "handle" is its pid.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <errno.h>
#include <poll.h>
#include <stdio.h>
#include <string.h>
#include <sys/syscall.h>
#include <unistd.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s))
        s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = '\0';
    return s;
}

static int put(const char *val, char *ret, int size)
{
    int n = (int)strlen(val);
    if (size <= 0)
        return 0;
    if (n > size - 1)
        n = size - 1;
    memcpy(ret, val, n);
    ret[n] = '\0';
    return n;
}

/* Reads [app] key=value from an INI file; the default when the section or key is missing. */
int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *ret, int size,
                             const char *file)
{
    char path[4096], line[4096], *p, *eq, *val;
    int in = 0, n;
    FILE *fp;

    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    fp = fopen(path, "r");
    if (fp) {
        while (fgets(line, sizeof line, fp)) {
            p = trim(line);
            if (*p == '[') {
                eq = strchr(p, ']');
                if (eq)
                    *eq = '\0';
                in = strcasecmp(trim(p + 1), app) == 0;
            } else if (in && *p != ';' && (eq = strchr(p, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(p), key) == 0) {
                    val = trim(eq + 1);
                    n = (int)strlen(val);
                    if (n >= 2 && (val[0] == '"' || val[0] == '\'') && val[n - 1] == val[0]) {
                        val[n - 1] = '\0';
                        val++;
                    }
                    fclose(fp);
                    return put(val, ret, size);
                }
            }
        }
        fclose(fp);
    }
    return put(def ? def : "", ret, size);
}

void Sleep(int ms)
{
    usleep((useconds_t)ms * 1000);
}

int OpenProcess(int access, int inherit, int pid)
{
    (void)access;
    (void)inherit;
    return pid;
}

/* 0 once the process has ended, 258 (WAIT_TIMEOUT) when it is still running after ms. */
int WaitForSingleObject(int pid, int ms)
{
    struct pollfd pfd;
    int rc, fd = (int)syscall(SYS_pidfd_open, pid, 0);

    if (fd < 0)
        return 0; /* already ended and reaped */
    pfd.fd = fd;
    pfd.events = POLLIN;
    do
        rc = poll(&pfd, 1, ms); /* a negative ms (INFINITE) waits for ever */
    while (rc < 0 && errno == EINTR);
    close(fd);
    return rc == 0 ? 258 : 0;
}

int CloseHandle(int handle)
{
    (void)handle;
    return 1;
}
