/*
 * STAND-IN for Windows' kernel32, which is not to be had here. It exports only the one call that
 * the library declares, SetThreadExecutionState (UspornyRezim in
 * src/ElcomEKasa/pokladnica_FM_ElcomEKasa.vb, which keeps the computer from power saving).
 * It keeps the calling thread's flags and touches no real power setting: a call whose flags hold
 * ES_CONTINUOUS stores them, any other call stores nothing; every call returns the thread's flags
 * from before it.
 */
#include <stdint.h>

#define ES_CONTINUOUS 0x80000000u

static __thread uint32_t flags = ES_CONTINUOUS;

uint32_t SetThreadExecutionState(uint32_t esFlags)
{
    uint32_t before = flags;
    if (esFlags & ES_CONTINUOUS)
        flags = esFlags;
    return before;
}
