/*
 * Stand-in for the few Windows API functions (user32, kernel32, advapi32) that the project calls
 * through DllImport/Declare, built to libwin32.so and mapped by <dllmap> in the exes' .config.
 * Each does the plain local equivalent, with the signature its Declare gives.
 * Ws2_32 inet_addr is mapped straight to libc's.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

/* user32 LockWorkStation (002 clsApi): lock the X session with the first locker found on PATH. */
void LockWorkStation(void)
{
    static const char *lockers[][2] = { { "xdg-screensaver", "xdg-screensaver lock" },
                                        { "xscreensaver-command", "xscreensaver-command -lock" } };
    const char *path = getenv("PATH");
    for (size_t i = 0; path && i < sizeof lockers / sizeof lockers[0]; i++) {
        char dirs[4096], file[4200];
        snprintf(dirs, sizeof dirs, "%s", path);
        for (char *d = strtok(dirs, ":"); d; d = strtok(NULL, ":")) {
            snprintf(file, sizeof file, "%s/%s", d, lockers[i][0]);
            if (access(file, X_OK) == 0) {
                int rc = system(lockers[i][1]);
                fprintf(stderr, "LockWorkStation: %s -> %d\n", lockers[i][1], rc);
                return;
            }
        }
    }
    fprintf(stderr, "LockWorkStation: no screen locker found, lock request recorded\n");
}

/* kernel32 OutputDebugStringA: the debugger output goes to stderr. */
void OutputDebugStringA(const char *text)
{
    fputs(text ? text : "", stderr);
    fflush(stderr);
}

void Sleep(int32_t ms)
{
    struct timespec t = { ms / 1000, (long)(ms % 1000) * 1000000L };
    while (nanosleep(&t, &t) == -1 && errno == EINTR)
        ;
}

/* SYSTEMTIME: eight 16-bit fields, UTC. */
void GetSystemTime(int16_t *st)
{
    struct timeval tv;
    struct tm tm;
    gettimeofday(&tv, NULL);
    gmtime_r(&tv.tv_sec, &tm);
    st[0] = (int16_t)(tm.tm_year + 1900);
    st[1] = (int16_t)(tm.tm_mon + 1);
    st[2] = (int16_t)tm.tm_wday;
    st[3] = (int16_t)tm.tm_mday;
    st[4] = (int16_t)tm.tm_hour;
    st[5] = (int16_t)tm.tm_min;
    st[6] = (int16_t)tm.tm_sec;
    st[7] = (int16_t)(tv.tv_usec / 1000);
}

/* Process "handles" are the process ids themselves. */
static int exited(pid_t pid)
{
    char path[64], state = 0;
    FILE *f;
    if (kill(pid, 0) == -1 && errno == ESRCH)
        return 1;
    snprintf(path, sizeof path, "/proc/%d/stat", (int)pid);
    if ((f = fopen(path, "r")) == NULL)
        return 1;
    if (fscanf(f, "%*d (%*[^)]) %c", &state) != 1)
        state = 0;
    fclose(f);
    return state == 'Z' || state == 'X';
}

intptr_t OpenProcess(uint32_t access, int32_t inherit, uint32_t pid)
{
    (void)access; (void)inherit;
    return pid > 0 && pid <= INT32_MAX && !exited((pid_t)pid) ? (intptr_t)pid : 0;
}

/* The exit code goes to *lpExitCode: 259 (STILL_ACTIVE) while the process runs. */
int32_t GetExitCodeProcess(intptr_t h, uint32_t *lpExitCode)
{
    siginfo_t si;
    uint32_t code = 259;
    if (h <= 0 || lpExitCode == NULL)
        return 0;
    if (exited((pid_t)h)) {
        memset(&si, 0, sizeof si);
        code = 0;
        if (waitid(P_PID, (id_t)h, &si, WEXITED | WNOHANG | WNOWAIT) == 0 && si.si_pid == h)
            code = si.si_code == CLD_EXITED ? (uint32_t)si.si_status : 1;
    }
    *lpExitCode = code;
    return 1;
}

int32_t CloseHandle(intptr_t h)
{
    return h > 0;
}

/* advapi32 LSA private data (001 clsApi.storeAutoLogonPassword). The LSA keeps its secrets apart
 * from the registry, for the system alone: here each secret is a file named after its key that
 * holds the UTF-16 data, readable by its owner only, in $WIN32_LSA_DIR (default /var/lib/win32-lsa). */
typedef struct { uint16_t Length, MaximumLength; uint16_t *Buffer; } LSA_UNICODE_STRING;
#define STATUS_ACCESS_DENIED 0xC0000022u

static const char *lsa_dir(void)
{
    const char *dir = getenv("WIN32_LSA_DIR");
    return dir && *dir ? dir : "/var/lib/win32-lsa";
}

uint32_t LsaOpenPolicy(void *system, void *attributes, uint32_t access, void **policy)
{
    (void)system; (void)attributes; (void)access;
    if (mkdir(lsa_dir(), 0700) == -1 && errno != EEXIST)
        return STATUS_ACCESS_DENIED;
    *policy = (void *)lsa_dir();
    return 0;
}

uint32_t LsaStorePrivateData(void *policy, LSA_UNICODE_STRING *key, LSA_UNICODE_STRING *data)
{
    char path[4200];
    int n = snprintf(path, sizeof path, "%s/", (const char *)policy), fd, ok;
    for (int i = 0; i < key->Length / 2 && n < (int)sizeof path - 1; i++)
        path[n++] = key->Buffer[i] < 128 && key->Buffer[i] != '/' ? (char)key->Buffer[i] : '_';
    path[n] = 0;
    if ((fd = open(path, O_WRONLY | O_CREAT | O_TRUNC, 0600)) == -1)
        return STATUS_ACCESS_DENIED;
    ok = write(fd, data->Buffer, data->Length) == data->Length;
    close(fd);
    return ok ? 0 : STATUS_ACCESS_DENIED;
}

uint32_t LsaClose(void *policy)
{
    (void)policy;
    return 0;
}
