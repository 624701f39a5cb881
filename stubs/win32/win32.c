/* Stand-in for the Win32 DLLs (kernel32, advapi32, user32, ...) that this project calls through
 * Declare statements, for running it under Mono on Linux. Built once and installed under each
 * DLL name Mono looks for. It does the real work over a folder tree, $WIN32STUB_DIR (default
 * /tmp/win32stub):
 *   pipe/<name>            a named pipe "\\.\pipe\<name>" (Unix socket, name in lower case;
 *                          each message is a 4-byte length and its bytes)
 *   winsta/<station>/<desktop>   window stations (folders) and their desktops (folders in them)
 * Win32 error codes are reported by setting errno last, which Mono reads as the last error. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_BAD_NETPATH 53
#define ERROR_BROKEN_PIPE 109
#define ERROR_INVALID_NAME 123
#define ERROR_PIPE_NOT_CONNECTED 233
#define ERROR_MORE_DATA 234

enum { FREE, PIPE_SERVER, PIPE_CLIENT, WINSTA };
typedef struct {
    int kind, fd, conn;          /* fd: listening or connected socket; conn: server's client */
    char *path;                  /* socket or station folder */
    unsigned char *msg;          /* the message being read, and how much of it is left */
    int msglen, msgpos;
} Handle;

#define MAXH 256
static Handle handles[MAXH];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int fail(int err, int ret) { errno = err; return ret; }

static int newhandle(int kind, int fd, char *path) {
    pthread_mutex_lock(&lock);
    for (int h = 1; h < MAXH; h++)
        if (handles[h].kind == FREE) {
            handles[h] = (Handle){ kind, fd, -1, path, NULL, 0, 0 };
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
    char *path = pipepath(name);
    if (!path) return -1;
    int fd = connectpipe(path);
    free(path);
    if (fd < 0) return fail(ERROR_FILE_NOT_FOUND, -1);
    return newhandle(PIPE_CLIENT, fd, NULL);
}

int CallNamedPipeA(const char *name, const unsigned char *in, int inSize, unsigned char *out,
                   int outSize, int *read, int timeout) {
    *read = 0;
    char *path = pipepath(name);
    if (!path) return 0;
    int fd = connectpipe(path);
    free(path);
    if (fd < 0) return fail(ERROR_FILE_NOT_FOUND, 0);
    Handle h = { PIPE_CLIENT, fd, -1, NULL, NULL, 0, 0 };
    int ok = sendmsg_(fd, in, inSize) ? readmsg(&h, fd, out, outSize, read)
                                      : fail(ERROR_PIPE_NOT_CONNECTED, 0);
    int err = errno;
    free(h.msg);    /* the rest of a longer reply is dropped */
    close(fd);
    return fail(err, ok);
}

int WaitNamedPipeA(const char *name, int timeout) {
    char *path = pipepath(name);
    if (!path) return 0;
    int fd = connectpipe(path);
    free(path);
    if (fd < 0) return fail(ERROR_FILE_NOT_FOUND, 0);
    close(fd);
    return fail(0, 1);
}

int CloseHandle(int hObject) {
    if (hObject <= 0 || hObject >= MAXH || handles[hObject].kind == FREE)
        return fail(ERROR_INVALID_HANDLE, 0);
    Handle *h = &handles[hObject];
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

/* ---- advapi32: nothing to secure here ---- */

int InitializeSecurityDescriptor(void *descriptor, int revision) { return fail(0, 1); }
int SetSecurityDescriptorDacl(void *descriptor, int present, int dacl, int defaulted) { return fail(0, 1); }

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
