/* Stand-in for the 32-bit address space of the Windows CE handheld: a host of this machine's
 * Mono runtime that is not position-independent, so that the brk heap, and with it the small
 * blocks of Marshal.AllocHGlobal, lies below 2^31 (on other threads too with
 * GLIBC_TUNABLES=glibc.malloc.arena_max=1). clsNetworkAdapters keeps addresses in Integers and
 * needs that. The heap takes 256 MB of address space at its next growth, before the runtime maps
 * its code into the low 2 GB (MAP_32BIT): the heap may start as high as 1 GB, and code mapped just
 * above it would stop its growth and send malloc to addresses above 2^31.
 * test.sh builds it with gcc -no-pie as stubs/network/bin/mono. */
#include <malloc.h>

int mono_main(int argc, char *argv[]);

int main(int argc, char *argv[])
{
    mallopt(M_TOP_PAD, 256 << 20);
    return mono_main(argc, argv);
}
