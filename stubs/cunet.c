/*
 * Stand-in for the USB-CUnet unit and its native driver library (cunet.dll), built to libcunet.so
 * so that src/Cunet.vb reaches it unchanged through Declare under Mono. It is not the maker's library.
 *
 * The unit's memory is 512 bytes kept in the file named by CUNET_MEM, read and written on every call,
 * so another process can set the switches and read the lamps while the program runs.
 * Bit address b is bit (b mod 8) of byte (b / 8); word address w starts at byte w - 1750, low byte first.
 */
#include <stdlib.h>
#include <fcntl.h>
#include <unistd.h>
#include <sys/file.h>
#include <sys/stat.h>

#define MEM_SIZE 512
#define WORD_BASE 1750
#define FW_VER 1
#define DLL_VER 1

/* Opens the memory file, created or grown to MEM_SIZE; -1 when CUNET_MEM is unset or can't be opened. */
static int mem_open(void)
{
    const char *path = getenv("CUNET_MEM");
    struct stat st;
    int fd;

    if (path == NULL)
        return -1;
    fd = open(path, O_RDWR | O_CREAT, 0666);
    if (fd >= 0 && fstat(fd, &st) == 0 && st.st_size < MEM_SIZE)
        ftruncate(fd, MEM_SIZE);
    return fd;
}

int cunet_usb_open(void)
{
    int fd = mem_open();

    if (fd < 0)
        return 0;
    close(fd);
    return 1;
}

void cunet_init(int arg1, int arg2, int arg3)
{
    (void)arg1;
    (void)arg2;
    (void)arg3;
}

int cunet_fw_ver(void)
{
    return FW_VER;
}

int cunet_dll_ver(void)
{
    return DLL_VER;
}

int cunet_in(int address, int size)
{
    unsigned char bytes[sizeof(int)] = {0};
    int fd = mem_open();
    int value = 0;
    int i;

    if (fd < 0)
        return 0;
    if (size > (int)sizeof(int))
        size = sizeof(int);
    pread(fd, bytes, size, address - WORD_BASE);
    close(fd);
    for (i = size - 1; i >= 0; i--)
        value = (value << 8) | bytes[i];
    return value;
}

/* Sets or clears one bit; the lock keeps the read-modify-write whole against other threads and processes. */
static void set_bit(int bit, int on)
{
    unsigned char byte = 0;
    int fd = mem_open();

    if (fd < 0)
        return;
    flock(fd, LOCK_EX);
    pread(fd, &byte, 1, bit / 8);
    if (on)
        byte |= 1 << (bit % 8);
    else
        byte &= ~(1 << (bit % 8));
    pwrite(fd, &byte, 1, bit / 8);
    close(fd);
}

void cunet_on(int bit)
{
    set_bit(bit, 1);
}

void cunet_off(int bit)
{
    set_bit(bit, 0);
}
