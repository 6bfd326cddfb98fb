/*
 * Stand-in for the 32-bit address space of the x86 process the library is built for. Loaded with
 * LD_PRELOAD, it places anonymous mappings below 2 GiB, so that the buffer address the managers
 * pass to the reader's driver through IntPtr.ToInt32 is the real one on 64-bit Mono. A mapping
 * that does not fit there is made where the system puts it.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <sys/mman.h>

#ifndef MAP_FIXED_NOREPLACE
#define MAP_FIXED_NOREPLACE 0x100000
#endif

#define LOW_START 0x10000000UL
#define LOW_END 0x80000000UL
#define STEP 0x10000UL

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static uintptr_t next_address = LOW_START;

void *mmap(void *addr, size_t length, int prot, int flags, int fd, off_t offset)
{
    static void *(*system_mmap)(void *, size_t, int, int, int, off_t);
    uintptr_t size = (length + STEP - 1) & ~(STEP - 1), address;
    int wrapped = 0;

    if (!system_mmap)
        system_mmap = (void *(*)(void *, size_t, int, int, int, off_t))dlsym(RTLD_NEXT, "mmap");
    if (addr || !(flags & MAP_ANONYMOUS) || (flags & (MAP_FIXED | MAP_FIXED_NOREPLACE)) || size == 0 || size > LOW_END - LOW_START)
        return system_mmap(addr, length, prot, flags, fd, offset);

    pthread_mutex_lock(&lock);
    for (address = next_address;; address += STEP) {
        void *mapped;
        if (address + size > LOW_END) {
            if (wrapped)
                break;
            wrapped = 1;
            address = LOW_START;
        }
        mapped = system_mmap((void *)address, length, prot, flags | MAP_FIXED_NOREPLACE, fd, offset);
        if (mapped == (void *)address) {
            next_address = address + size;
            pthread_mutex_unlock(&lock);
            return mapped;
        }
        if (mapped != MAP_FAILED)
            munmap(mapped, length);
    }
    pthread_mutex_unlock(&lock);
    return system_mmap(addr, length, prot, flags, fd, offset);
}

void *mmap64(void *addr, size_t length, int prot, int flags, int fd, off_t offset)
{
    return mmap(addr, length, prot, flags, fd, offset);
}
