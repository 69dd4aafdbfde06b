/*
 * Stand-in for N1MM+ in MorseRunner mode, off Windows: finds Morse Runner's
 * window by its title and drives it the way the logger does, through the
 * stand-in window manager in stubs/user32 (linked in).
 *
 *   n1mm-sender TITLE COMMAND...
 *     post MSG [WPARAM [LPARAM]]  PostMessage, e.g. post 32771 (WM_CQWW),
 *                                 post 32790 32785 5 (WM_SETBC, QRN 5)
 *     key VK                      PostMessage WM_KEYDOWN, VK a number or F1..F12
 *     copy TYPE TEXT              SendMessage WM_COPYDATA, e.g. copy 32775 DL1ABC
 *                                 (WM_SETCALL), copy 32778 32 (WM_SETCWSPEED)
 *     tx                          SendMessage WM_GETTXSTATUS, prints its answer
 *     sleep MS
 * It waits up to 15 s for the window to appear.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef struct { intptr_t dwData; uint32_t cbData; void *lpData; } COPYDATASTRUCT;
void *FindWindowW(const uint16_t *cls, const uint16_t *title);
int PostMessageW(void *hwnd, uint32_t msg, intptr_t w, intptr_t l);
intptr_t SendMessageW(void *hwnd, uint32_t msg, intptr_t w, intptr_t l);

#define WM_COPYDATA 0x004A
#define WM_KEYDOWN 0x0100
#define WM_GETTXSTATUS 32780
#define VK_F1 0x70

int main(int argc, char **argv) {
    uint16_t title[256] = { 0 };
    void *hwnd = NULL;
    if (argc < 3) { fprintf(stderr, "usage: n1mm-sender TITLE post|key|copy|tx|sleep ...\n"); return 2; }
    for (size_t i = 0; argv[1][i] && i < 255; i++) title[i] = (unsigned char)argv[1][i];
    for (int tries = 0; !hwnd && tries < 150; tries++) if (!(hwnd = FindWindowW(NULL, title))) usleep(100000);
    if (!hwnd) { fprintf(stderr, "no window '%s'\n", argv[1]); return 1; }
    for (int i = 2; i < argc; i++) {
        const char *cmd = argv[i];
        if (!strcmp(cmd, "post") && i + 1 < argc) {
            long msg = atol(argv[++i]), w = 0, l = 0;
            if (i + 1 < argc && argv[i + 1][0] >= '0' && argv[i + 1][0] <= '9') w = atol(argv[++i]);
            if (i + 1 < argc && argv[i + 1][0] >= '0' && argv[i + 1][0] <= '9') l = atol(argv[++i]);
            if (!PostMessageW(hwnd, (uint32_t)msg, w, l)) return 1;
        } else if (!strcmp(cmd, "key") && i + 1 < argc) {
            const char *k = argv[++i];
            long vk = (k[0] == 'F' || k[0] == 'f') && k[1] ? VK_F1 + atol(k + 1) - 1 : atol(k);
            if (!PostMessageW(hwnd, WM_KEYDOWN, vk, 1)) return 1;
        } else if (!strcmp(cmd, "copy") && i + 2 < argc) {
            long type = atol(argv[++i]);
            char *text = argv[++i];
            COPYDATASTRUCT cds = { type, (uint32_t)strlen(text) + 1, text };
            SendMessageW(hwnd, WM_COPYDATA, 0, (intptr_t)&cds);
        } else if (!strcmp(cmd, "tx")) {
            printf("%ld\n", (long)SendMessageW(hwnd, WM_GETTXSTATUS, 0, 0));
            fflush(stdout);
        } else if (!strcmp(cmd, "sleep") && i + 1 < argc) {
            usleep(atol(argv[++i]) * 1000);
        } else { fprintf(stderr, "unknown command '%s'\n", cmd); return 2; }
    }
    return 0;
}
