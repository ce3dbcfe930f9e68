/* Stand-in for the kernel32 entries the module declares, done with the POSIX calls:
   CreateFileW opens a file (no sharing: an exclusive lock), CloseHandle closes it, and
   Get/SetFileAttributesA read and set the read-only state as the file's write permission. */
#include <errno.h>
#include <fcntl.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define FILE_ATTRIBUTE_READONLY 0x1
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define FILE_ATTRIBUTE_NORMAL 0x80

/* Mono hands names over in UTF-8; paths built with backslashes get slashes. */
static void unixpath(char *path, size_t size, const char *name)
{
    size_t n;
    for (n = 0; name[n] && n < size - 1; n++) path[n] = name[n] == '\\' ? '/' : name[n];
    path[n] = 0;
}

int CreateFileW(const char *name, unsigned access, int share, void *security, int disposition, int flags, int templ)
{
    char path[4096];
    int mode, fd;
    unixpath(path, sizeof path, name);
    mode = (access & GENERIC_WRITE) ? ((access & GENERIC_READ) ? O_RDWR : O_WRONLY) : O_RDONLY;
    switch (disposition) {
    case 1: mode |= O_CREAT | O_EXCL; break;  /* CREATE_NEW */
    case 2: mode |= O_CREAT | O_TRUNC; break; /* CREATE_ALWAYS */
    case 4: mode |= O_CREAT; break;           /* OPEN_ALWAYS */
    case 5: mode |= O_TRUNC; break;           /* TRUNCATE_EXISTING */
    }
    fd = open(path, mode, 0666);
    if (fd < 0) return -1;
    if (share == 0 && flock(fd, LOCK_EX | LOCK_NB) != 0) {
        int e = errno;
        close(fd);
        errno = e;
        return -1;
    }
    return fd;
}

int CloseHandle(int handle)
{
    return close(handle) == 0;
}

int GetFileAttributesA(const char *name)
{
    char path[4096];
    struct stat st;
    int attributes = 0;
    unixpath(path, sizeof path, name);
    if (stat(path, &st) != 0) return -1;
    if (S_ISDIR(st.st_mode)) attributes |= FILE_ATTRIBUTE_DIRECTORY;
    if (!(st.st_mode & (S_IWUSR | S_IWGRP | S_IWOTH))) attributes |= FILE_ATTRIBUTE_READONLY;
    return attributes ? attributes : FILE_ATTRIBUTE_NORMAL;
}

int SetFileAttributesA(const char *name, int attributes)
{
    char path[4096];
    struct stat st;
    unixpath(path, sizeof path, name);
    if (stat(path, &st) != 0) return 0;
    if (attributes & FILE_ATTRIBUTE_READONLY) st.st_mode &= ~(S_IWUSR | S_IWGRP | S_IWOTH);
    else st.st_mode |= S_IWUSR;
    return chmod(path, st.st_mode & 07777) == 0;
}
