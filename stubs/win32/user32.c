/*
 * Stand-in for PowerHome's side of user32's SendMessage, which the PowerHome plug-ins use to hand
 * formulas to PowerHome (message 74, WM_COPYDATA, with a COPYDATASTRUCT). It evaluates nothing:
 * it prints one line a formula, "PowerHome <dwData>: <lpData>". When the environment variable
 * PH_FORMULA_RESULT is set it answers as PowerHome does, with the address of a COPYDATASTRUCT
 * whose lpData is that text; the plug-ins read the address through an Int32, so it is kept below
 * 2 GiB: MAP_32BIT where the headers define it (x86_64); elsewhere (aarch64) a hint address well
 * below 2 GiB, moved on past each answer, and an answer that still lands above is unmapped and 0
 * returned. Never freed, as another thread may still be reading an earlier one.
 * Unset, it returns 0. Built to libuser32.so, which Mono finds for
 * [DllImport("user32.dll")] through LD_LIBRARY_PATH.
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#ifndef MAP_32BIT
#define MAP_32BIT 0
#endif

static unsigned long next_low = 0x40000000; /* the next hint address */

typedef struct {
    int dwData;
    int cbData;
    char *lpData;
} COPYDATASTRUCT;

long SendMessage(int hwnd, int msg, int wparam, COPYDATASTRUCT *cds)
{
    COPYDATASTRUCT *answer;
    const char *result;
    size_t len, page, size;

    if (msg != 74 || cds == NULL) return 0;
    printf("PowerHome %d: %s\n", cds->dwData, cds->lpData ? cds->lpData : "");
    fflush(stdout);
    result = getenv("PH_FORMULA_RESULT");
    if (result == NULL) return 0;
    len = strlen(result);
    page = (size_t)sysconf(_SC_PAGESIZE);
    size = (sizeof *answer + len + page) / page * page;
    answer = mmap((void *)__atomic_fetch_add(&next_low, size, __ATOMIC_SEQ_CST), size,
                  PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (answer == MAP_FAILED) return 0;
    if ((unsigned long)answer + size > 0x80000000UL) {
        munmap(answer, size);
        return 0;
    }
    answer->dwData = cds->dwData;
    answer->cbData = (int)len;
    answer->lpData = (char *)(answer + 1);
    memcpy(answer->lpData, result, len + 1);
    return (long)answer;
}
