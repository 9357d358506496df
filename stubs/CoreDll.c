/*
 * Stand-in for the Windows CE phone's CoreDll.DLL, the device library the game's Sound class calls.
 * Only PlaySound is here. It plays nothing: it checks the call as the device would take it and
 * reports the sound on standard error. Built by src/Moorhuhn/MoorHuhn.csproj into libCoreDll.DLL.so.
 */
#include <stdio.h>
#include <string.h>
#include <stdint.h>

#define SND_MEMORY 0x0004

int PlaySound(const unsigned char *sound, void *module, int flags)
{
    uint32_t size;

    (void)module;
    if (!(flags & SND_MEMORY) || sound == NULL || memcmp(sound, "RIFF", 4) != 0 || memcmp(sound + 8, "WAVE", 4) != 0)
        return 0;
    /* The RIFF size field counts the bytes after itself and the tag before it. */
    size = (uint32_t)sound[4] | (uint32_t)sound[5] << 8 | (uint32_t)sound[6] << 16 | (uint32_t)sound[7] << 24;
    fprintf(stderr, "PlaySound: WAVE of %u bytes\n", size + 8);
    return 1;
}
