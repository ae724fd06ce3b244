/* Stand-in for the 32-bit address space of the Windows CE handheld: a host of this machine's
 * Mono runtime that is not position-independent, so that the brk heap, and with it the small
 * blocks of Marshal.AllocHGlobal, lies below 2^31 (on other threads too with
 * GLIBC_TUNABLES=glibc.malloc.arena_max=1). clsNetworkAdapters keeps addresses in Integers and
 * needs that. test.sh builds it with gcc -no-pie as stubs/network/bin/mono. */
int mono_main(int argc, char *argv[]);

int main(int argc, char *argv[])
{
    return mono_main(argc, argv);
}
