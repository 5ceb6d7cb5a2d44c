/* Stand-in for Windows' kernel32, which Linux lacks: the five calls that TMS200_Memory declares.
   A section named NAME is the POSIX shared-memory object "/NAME" (/dev/shm/NAME), its handle the
   descriptor. Build: gcc -shared -fPIC -o stubs/libkernel32.so stubs/kernel32.c */
#define _GNU_SOURCE
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

#define MAX_VIEWS 64

static __thread int last_error;
static struct { void *at; size_t bytes; } views[MAX_VIEWS];
static pthread_mutex_t views_lock = PTHREAD_MUTEX_INITIALIZER;

int GetLastError(void) { return last_error; }

int OpenFileMappingA(int access, int inherit, const char *name)
{
    char path[256];
    int fd = -1;
    if (name && snprintf(path, sizeof path, "/%s", name) < (int)sizeof path)
        fd = shm_open(path, O_RDONLY, 0);
    if (fd == 0) { fd = fcntl(0, F_DUPFD, 1); close(0); }
    last_error = fd > 0 ? 0 : 2; /* ERROR_FILE_NOT_FOUND */
    return fd > 0 ? fd : 0;
}

void *MapViewOfFile(int handle, int access, int offsetHigh, int offsetLow, int bytes)
{
    off_t offset = (off_t)(uint32_t)offsetHigh << 32 | (uint32_t)offsetLow;
    long page = sysconf(_SC_PAGESIZE);
    struct stat st;
    if (bytes <= 0 || fstat(handle, &st) || offset + bytes > (st.st_size + page - 1) / page * page)
        return NULL; /* past the object's last page a read would fault */
    void *at = mmap(NULL, bytes, PROT_READ, MAP_SHARED, handle, offset);
    if (at == MAP_FAILED)
        return NULL;
    int i = 0;
    pthread_mutex_lock(&views_lock);
    while (i < MAX_VIEWS && views[i].at)
        i++;
    if (i < MAX_VIEWS) { views[i].at = at; views[i].bytes = bytes; }
    pthread_mutex_unlock(&views_lock);
    if (i == MAX_VIEWS) { munmap(at, bytes); return NULL; } /* no room to remember it for UnmapViewOfFile */
    return at;
}

int UnmapViewOfFile(void *address)
{
    int done = 0;
    pthread_mutex_lock(&views_lock);
    for (int i = 0; i < MAX_VIEWS && !done; i++)
        if (views[i].at == address) {
            done = munmap(views[i].at, views[i].bytes) == 0;
            views[i].at = NULL;
        }
    pthread_mutex_unlock(&views_lock);
    return done;
}

int CloseHandle(int handle) { return handle != 0 && close(handle) == 0; }
