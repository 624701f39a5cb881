/* Stand-in for the Win32 DLLs (kernel32, advapi32, user32, ...) that this project calls through
 * Declare statements, for running it under Mono on Linux. Built once and installed under each
 * DLL name Mono looks for. It does the real work over a folder tree, $WIN32STUB_DIR (default
 * /tmp/win32stub):
 *   pipe/<name>            a named pipe "\\.\pipe\<name>" (Unix socket, name in lower case;
 *                          each message is a 4-byte length and its bytes)
 *   winsta/<station>/<desktop>   window stations (folders) and their desktops (folders in them)
 *   session/<id>           a session with a signed-in user; the file holds its WinStation name
 *   console                the id of the session at the console (absent: none)
 * A process started in a session is a program run here (a .exe under mono). Handles are small
 * numbers; a pointer-sized handle argument is read as an int.
 * Win32 error codes are reported by setting errno last, which Mono reads as the last error. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <spawn.h>
#include <sys/un.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_BAD_NETPATH 53
#define ERROR_BROKEN_PIPE 109
#define ERROR_INVALID_NAME 123
#define ERROR_PIPE_NOT_CONNECTED 233
#define ERROR_MORE_DATA 234
#define STILL_ACTIVE 259
#define ERROR_NO_TOKEN 1008

enum { FREE, PIPE_SERVER, PIPE_CLIENT, WINSTA, TOKEN, PROCESS, THREAD };
typedef struct {
    int kind, fd, conn;          /* fd: listening or connected socket; conn: server's client */
    char *path;                  /* socket or station folder */
    unsigned char *msg;          /* the message being read, and how much of it is left */
    int msglen, msgpos;
    int pid, code, killcode;     /* a process: its exit code (STILL_ACTIVE until reaped) */
} Handle;

#define MAXH 256
static Handle handles[MAXH];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int fail(int err, int ret) { errno = err; return ret; }

static int newhandle(int kind, int fd, char *path) {
    pthread_mutex_lock(&lock);
    for (int h = 1; h < MAXH; h++)
        if (handles[h].kind == FREE) {
            handles[h] = (Handle){ .kind = kind, .fd = fd, .conn = -1, .path = path,
                                   .code = STILL_ACTIVE, .killcode = -1 };
            pthread_mutex_unlock(&lock);
            return h;
        }
    pthread_mutex_unlock(&lock);
    free(path);
    return -1;
}

static Handle *get(int h, int kind) {
    return (h > 0 && h < MAXH && handles[h].kind == kind) ? &handles[h] : NULL;
}

static char *stubpath(const char *sub, const char *name) {
    const char *dir = getenv("WIN32STUB_DIR");
    char *p;
    if (!dir || !*dir) dir = "/tmp/win32stub";
    if (asprintf(&p, "%s/%s%s%s", dir, sub, name ? "/" : "", name ? name : "") < 0) return NULL;
    return p;
}

/* "\\.\pipe\Name" -> $WIN32STUB_DIR/pipe/name; NULL with errno set for another host or form. */
static char *pipepath(const char *name) {
    if (strncmp(name, "\\\\.\\", 4) != 0) return (errno = ERROR_BAD_NETPATH, NULL);
    if (strncasecmp(name + 4, "pipe\\", 5) != 0 || !name[9]) return (errno = ERROR_INVALID_NAME, NULL);
    char *lower = strdup(name + 9);
    for (char *c = lower; *c; c++) *c = *c == '/' ? '_' : tolower((unsigned char)*c);
    char *p = stubpath("pipe", lower);
    free(lower);
    return p;
}

static int connectpipe(const char *path) {
    struct sockaddr_un a = { .sun_family = AF_UNIX };
    int fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    strncpy(a.sun_path, path, sizeof a.sun_path - 1);
    if (fd >= 0 && connect(fd, (struct sockaddr *)&a, sizeof a) == 0) return fd;
    if (fd >= 0) close(fd);
    return -1;
}

/* A client's connection to the live server of a pipe; -1 with the Win32 error set if none. */
static int openpipe(const char *name) {
    char *path = pipepath(name);
    if (!path) return -1;
    int fd = connectpipe(path);
    free(path);
    return fd < 0 ? fail(ERROR_FILE_NOT_FOUND, -1) : fd;
}

static int sendall(int fd, const void *buf, size_t n) {
    for (const char *p = buf; n > 0; ) {
        ssize_t w = send(fd, p, n, MSG_NOSIGNAL);
        if (w <= 0) return 0;
        p += w; n -= w;
    }
    return 1;
}

static int recvall(int fd, void *buf, size_t n) {
    for (char *p = buf; n > 0; ) {
        ssize_t r = recv(fd, p, n, 0);
        if (r <= 0) return 0;
        p += r; n -= r;
    }
    return 1;
}

static int sendmsg_(int fd, const void *buf, int n) {
    unsigned int len = n;
    return sendall(fd, &len, 4) && sendall(fd, buf, n);
}

/* Reads what is left of the current message, or the next one, into buf as ReadFile does. */
static int readmsg(Handle *h, int fd, unsigned char *buf, int n, int *read) {
    *read = 0;
    if (!h->msg) {
        unsigned int len;
        if (!recvall(fd, &len, 4)) return fail(ERROR_BROKEN_PIPE, 0);
        h->msg = malloc(len ? len : 1);
        h->msglen = len; h->msgpos = 0;
        if (!recvall(fd, h->msg, len)) { free(h->msg); h->msg = NULL; return fail(ERROR_BROKEN_PIPE, 0); }
    }
    int left = h->msglen - h->msgpos, take = left < n ? left : n;
    memcpy(buf, h->msg + h->msgpos, take);
    h->msgpos += take;
    *read = take;
    if (take < left) return fail(ERROR_MORE_DATA, 0);
    free(h->msg); h->msg = NULL;
    return fail(0, 1);
}

/* ---- kernel32: named pipes ---- */

int CreateNamedPipeA(const char *name, int openMode, int pipeMode, int maxInstances, int outSize,
                     int inSize, int timeout, void *security) {
    char *path = pipepath(name);
    if (!path) return -1;
    char *dir = stubpath("pipe", NULL);
    mkdir(dir, 0777);
    free(dir);
    int fd = connectpipe(path);
    if (fd >= 0) { close(fd); free(path); return fail(ERROR_ACCESS_DENIED, -1); }
    unlink(path);   /* left by a server that is gone */
    struct sockaddr_un a = { .sun_family = AF_UNIX };
    strncpy(a.sun_path, path, sizeof a.sun_path - 1);
    fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (fd < 0 || bind(fd, (struct sockaddr *)&a, sizeof a) != 0 || listen(fd, 64) != 0) {
        int err = errno;
        if (fd >= 0) close(fd);
        free(path);
        return fail(err == EACCES ? ERROR_ACCESS_DENIED : ERROR_INVALID_NAME, -1);
    }
    return newhandle(PIPE_SERVER, fd, path);
}

int ConnectNamedPipe(int hPipe, void *overlapped) {
    Handle *h = get(hPipe, PIPE_SERVER);
    if (!h) return fail(ERROR_INVALID_HANDLE, 0);
    int c = accept4(h->fd, NULL, NULL, SOCK_CLOEXEC);
    if (c < 0) return fail(ERROR_BROKEN_PIPE, 0);
    h->conn = c;
    return fail(0, 1);
}

int DisconnectNamedPipe(int hPipe) {
    Handle *h = get(hPipe, PIPE_SERVER);
    if (!h) return fail(ERROR_INVALID_HANDLE, 0);
    if (h->conn >= 0) close(h->conn);
    h->conn = -1;
    free(h->msg); h->msg = NULL;
    return fail(0, 1);
}

static int connfd(int hFile, Handle **h) {
    *h = get(hFile, PIPE_SERVER);
    if (*h) return (*h)->conn;
    *h = get(hFile, PIPE_CLIENT);
    return *h ? (*h)->fd : -1;
}

int ReadFile(int hFile, unsigned char *buf, int n, int *read, void *overlapped) {
    Handle *h;
    int fd = connfd(hFile, &h);
    *read = 0;
    if (!h) return fail(ERROR_INVALID_HANDLE, 0);
    if (fd < 0) return fail(ERROR_PIPE_NOT_CONNECTED, 0);
    return readmsg(h, fd, buf, n, read);
}

int WriteFile(int hFile, const unsigned char *buf, int n, int *written, void *overlapped) {
    Handle *h;
    int fd = connfd(hFile, &h);
    *written = 0;
    if (!h) return fail(ERROR_INVALID_HANDLE, 0);
    if (fd < 0 || !sendmsg_(fd, buf, n)) return fail(ERROR_PIPE_NOT_CONNECTED, 0);
    *written = n;
    return fail(0, 1);
}

int FlushFileBuffers(int hFile) {
    Handle *h;
    connfd(hFile, &h);
    return h ? fail(0, 1) : fail(ERROR_INVALID_HANDLE, 0);
}

int GetFileSize(int hFile, int *high) {
    Handle *h;
    connfd(hFile, &h);
    if (high) *high = 0;
    if (!h) return fail(ERROR_INVALID_HANDLE, -1);
    return fail(0, h->msg ? h->msglen - h->msgpos : 0);
}

int SetNamedPipeHandleState(int hPipe, int *mode, void *maxCount, void *timeout) {
    return get(hPipe, PIPE_CLIENT) ? fail(0, 1) : fail(ERROR_INVALID_HANDLE, 0);
}

int CreateFileA(const char *name, int access, int share, void *security, int disposition,
                int flags, int templ) {
    int fd = openpipe(name);
    return fd < 0 ? -1 : newhandle(PIPE_CLIENT, fd, NULL);
}

int CallNamedPipeA(const char *name, const unsigned char *in, int inSize, unsigned char *out,
                   int outSize, int *read, int timeout) {
    *read = 0;
    int fd = openpipe(name);
    if (fd < 0) return 0;
    Handle h = { .kind = PIPE_CLIENT, .fd = fd, .conn = -1 };
    int ok = sendmsg_(fd, in, inSize) ? readmsg(&h, fd, out, outSize, read)
                                      : fail(ERROR_PIPE_NOT_CONNECTED, 0);
    int err = errno;
    free(h.msg);    /* the rest of a longer reply is dropped */
    close(fd);
    return fail(err, ok);
}

int WaitNamedPipeA(const char *name, int timeout) {
    int fd = openpipe(name);
    if (fd < 0) return 0;
    close(fd);
    return fail(0, 1);
}

static void reap(Handle *h);

int CloseHandle(int hObject) {
    if (hObject <= 0 || hObject >= MAXH || handles[hObject].kind == FREE)
        return fail(ERROR_INVALID_HANDLE, 0);
    Handle *h = &handles[hObject];
    if (h->kind == PROCESS) reap(h);
    if (h->conn >= 0) close(h->conn);
    if (h->fd >= 0) close(h->fd);
    if (h->kind == PIPE_SERVER) unlink(h->path);   /* frees the name */
    free(h->path);
    free(h->msg);
    pthread_mutex_lock(&lock);
    h->kind = FREE;
    pthread_mutex_unlock(&lock);
    return fail(0, 1);
}

/* ---- advapi32, kernel32: security descriptors (nothing to secure here) ---- */

/* The descriptor is a copy of its SDDL text, freed with LocalFree. */
int ConvertStringSecurityDescriptorToSecurityDescriptorA(const char *sddl, int revision, void **descriptor, void *size) {
    *descriptor = strdup(sddl);
    return fail(0, 1);
}
void *LocalFree(void *mem) { free(mem); return NULL; }

/* ---- user32: window stations and desktops ---- */

typedef int (*EnumNameProc)(const char *name, int lParam);

static int isdir(const struct dirent *e) { return e->d_type == DT_DIR && e->d_name[0] != '.'; }

static int enumfolders(const char *dir, EnumNameProc proc, int lParam) {
    struct dirent **names;
    int n = scandir(dir, &names, isdir, alphasort), go = 1;
    if (n < 0) return fail(ERROR_FILE_NOT_FOUND, 0);
    for (int i = 0; i < n; i++) {
        if (go) go = proc(names[i]->d_name, lParam);
        free(names[i]);
    }
    free(names);
    return fail(0, 1);
}

int EnumWindowStationsA(EnumNameProc proc, int lParam) {
    char *dir = stubpath("winsta", NULL);
    int ok = enumfolders(dir, proc, lParam), err = errno;
    free(dir);
    return fail(err, ok);
}

int OpenWindowStationA(const char *name, int inherit, int access) {
    struct stat st;
    char *path = stubpath("winsta", name);
    if (!*name || strchr(name, '/') || stat(path, &st) != 0 || !S_ISDIR(st.st_mode)) {
        free(path);
        return fail(ERROR_FILE_NOT_FOUND, 0);
    }
    int h = newhandle(WINSTA, -1, path);
    return h < 0 ? 0 : fail(0, h);
}

int EnumDesktopsA(int hWinSta, EnumNameProc proc, int lParam) {
    Handle *h = get(hWinSta, WINSTA);
    return h ? enumfolders(h->path, proc, lParam) : fail(ERROR_INVALID_HANDLE, 0);
}

int CloseWindowStation(int hWinSta) {
    return get(hWinSta, WINSTA) ? CloseHandle(hWinSta) : fail(ERROR_INVALID_HANDLE, 0);
}

/* ---- wtsapi32, kernel32, advapi32: sessions and the processes started in them ---- */

int WTSGetActiveConsoleSessionId(void) {
    char *path = stubpath("console", NULL);
    FILE *f = fopen(path, "r");
    int id = -1;    /* 0xFFFFFFFF: no session at the console */
    free(path);
    if (f) {
        if (fscanf(f, "%d", &id) != 1) id = -1;
        fclose(f);
    }
    return id;
}

typedef struct { int SessionId; char *pWinStationName; int State; } WTS_SESSION_INFO;

static int issession(const struct dirent *e) { return e->d_type == DT_REG && isdigit((unsigned char)e->d_name[0]); }

int WTSEnumerateSessionsA(void *server, int reserved, int version, WTS_SESSION_INFO **info, int *count) {
    struct dirent **names;
    char *dir = stubpath("session", NULL), *text[MAXH];
    int n = scandir(dir, &names, issession, alphasort), console = WTSGetActiveConsoleSessionId();
    size_t size = 0;
    *count = 0;
    if (n < 0) n = 0;
    if (n > MAXH) n = MAXH;
    for (int i = 0; i < n; i++) {
        char *path, line[256] = "";
        FILE *f = asprintf(&path, "%s/%s", dir, names[i]->d_name) < 0 ? NULL : fopen(path, "r");
        if (f && fgets(line, sizeof line, f)) line[strcspn(line, "\r\n")] = 0;
        if (f) fclose(f);
        free(path);
        text[i] = strdup(line);
        size += sizeof(WTS_SESSION_INFO) + strlen(line) + 1;
    }
    *info = malloc(size ? size : 1);
    char *strings = (char *)(*info + n);
    for (int i = 0; i < n; i++) {
        int id = atoi(names[i]->d_name);
        (*info)[i] = (WTS_SESSION_INFO){ id, strcpy(strings, text[i]), id == console ? 0 : 4 };  /* WTSActive, WTSDisconnected */
        strings += strlen(text[i]) + 1;
        free(text[i]);
        free(names[i]);
    }
    if (n) free(names);
    free(dir);
    *count = n;
    return fail(0, 1);
}

void WTSFreeMemory(void *memory) { free(memory); }

int WTSQueryUserToken(int sessionId, intptr_t *token) {
    struct stat st;
    char *path, id[16];
    snprintf(id, sizeof id, "%d", sessionId);
    path = stubpath("session", id);
    int found = stat(path, &st) == 0 && S_ISREG(st.st_mode);
    free(path);
    if (!found) return fail(ERROR_NO_TOKEN, 0);
    *token = newhandle(TOKEN, -1, NULL);
    return fail(0, 1);
}

typedef struct { intptr_t hProcess, hThread; int dwProcessId, dwThreadId; } PROCESS_INFORMATION;

/* Runs the command line here: words split at spaces, "..." kept whole; a .exe runs under mono. */
int CreateProcessAsUserA(int hToken, const char *app, const char *cmdLine, void *processAttr,
                         void *threadAttr, int inherit, int flags, void *env, const char *dir,
                         void *startupInfo, PROCESS_INFORMATION *pi) {
    if (!get(hToken, TOKEN)) return fail(ERROR_INVALID_HANDLE, 0);
    char *copy = strdup(cmdLine), *argv[66] = { "mono" }, *p = copy;
    int argc = 1;
    while (*p && argc < 65) {
        while (*p == ' ') p++;
        if (!*p) break;
        int quoted = *p == '"';
        argv[argc++] = p += quoted;
        p += strcspn(p, quoted ? "\"" : " ");
        if (*p) *p++ = 0;
    }
    argv[argc] = NULL;
    size_t len = argc > 1 ? strlen(argv[1]) : 0;
    char **run = len > 4 && strcasecmp(argv[1] + len - 4, ".exe") == 0 ? argv : argv + 1;
    pid_t pid;
    extern char **environ;
    int err = argc > 1 ? posix_spawnp(&pid, run[0], NULL, NULL, run, environ) : ENOENT;
    free(copy);
    if (err) return fail(ERROR_FILE_NOT_FOUND, 0);
    int hp = newhandle(PROCESS, -1, NULL);
    handles[hp].pid = pid;
    *pi = (PROCESS_INFORMATION){ hp, newhandle(THREAD, -1, NULL), pid, pid };
    return fail(0, 1);
}

static void reap(Handle *h) {
    int status;
    pthread_mutex_lock(&lock);
    if (h->code == STILL_ACTIVE && waitpid(h->pid, &status, WNOHANG) == h->pid)
        h->code = WIFEXITED(status) ? WEXITSTATUS(status)
                : h->killcode >= 0 ? h->killcode : 128 + WTERMSIG(status);
    pthread_mutex_unlock(&lock);
}

int WaitForSingleObject(int hHandle, int milliseconds) {
    struct timespec start, now;
    clock_gettime(CLOCK_MONOTONIC, &start);
    for (;;) {
        Handle *h = get(hHandle, PROCESS);
        if (!h) return fail(ERROR_INVALID_HANDLE, -1);   /* WAIT_FAILED */
        reap(h);
        if (h->code != STILL_ACTIVE) return fail(0, 0);   /* WAIT_OBJECT_0 */
        clock_gettime(CLOCK_MONOTONIC, &now);
        if (milliseconds != -1 && (now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000 >= milliseconds)
            return fail(0, 258);   /* WAIT_TIMEOUT */
        usleep(10000);
    }
}

int GetExitCodeProcess(int hProcess, int *exitCode) {
    Handle *h = get(hProcess, PROCESS);
    if (!h) return fail(ERROR_INVALID_HANDLE, 0);
    reap(h);
    *exitCode = h->code;
    return fail(0, 1);
}

int TerminateProcess(int hProcess, int exitCode) {
    Handle *h = get(hProcess, PROCESS);
    if (!h) return fail(ERROR_INVALID_HANDLE, 0);
    h->killcode = exitCode;
    return kill(h->pid, SIGKILL) == 0 ? fail(0, 1) : fail(ERROR_INVALID_HANDLE, 0);
}
