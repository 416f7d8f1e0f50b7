/* Stand-in for user32's GetAsyncKeyState (Windows keyboard state), which is not on this machine.
   Standard input holds one line a frame naming the keys held in it (Esc, Up, Down, Left, Right,
   F1, a letter or a digit; any case). The first call reads the first line; a key asked for again
   since the last line starts the next frame's line. At the end of input, Escape is held. */
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char line[1024], asked[256];
static int started, ended;

short GetAsyncKeyState(int vk)
{
    static const char *names[256] = { [0x1B] = "Esc", [0x25] = "Left", [0x26] = "Up", [0x27] = "Right", [0x28] = "Down", [0x70] = "F1" };
    char name[2] = { 0 }, copy[sizeof line], *word;
    const char *want;
    vk &= 255;
    if (!started || asked[vk]) {
        started = 1;
        memset(asked, 0, sizeof asked);
        if (!ended && !fgets(line, sizeof line, stdin)) ended = 1;
    }
    asked[vk] = 1;
    if (ended) return vk == 0x1B ? (short)0x8001 : 0;
    if ((vk >= '0' && vk <= '9') || (vk >= 'A' && vk <= 'Z')) name[0] = vk;
    if (!*(want = names[vk] ? names[vk] : name)) return 0;
    strcpy(copy, line);
    for (word = strtok(copy, " \t\r\n"); word; word = strtok(NULL, " \t\r\n"))
        if (!strcasecmp(word, want)) return (short)0x8001;
    return 0;
}
