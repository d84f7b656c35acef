/* Stand-in for the joystick calls of Windows' winmm.dll, which Linux lacks. The driver supports
   16 joystick ids; one joystick, ten buttons, X/Y/R/U axes and a four-way POV, is plugged in at
   id 0. Axes rest centred, the POV centred (0xFFFF) and the buttons released; only a test's own
   call to joystick_stub_set moves them. */
#include <stdint.h>
#include <string.h>

#define JOYERR_NOERROR 0
#define JOYERR_PARMS 165
#define JOYERR_UNPLUGGED 167
#define MAX_IDS 16

typedef struct { uint32_t wXpos, wYpos, wZpos, wButtons; } JOYINFO;
typedef struct {
    uint32_t dwSize, dwFlags, dwXpos, dwYpos, dwZpos, dwRpos, dwUpos, dwVpos,
             dwButtons, dwButtonNumber, dwPOV, dwReserved1, dwReserved2;
} JOYINFOEX;
typedef struct {
    uint16_t wMid, wPid, szPname[32];
    uint32_t wXmin, wXmax, wYmin, wYmax, wZmin, wZmax, wNumButtons, wPeriodMin, wPeriodMax,
             wRmin, wRmax, wUmin, wUmax, wVmin, wVmax, wCaps, wMaxAxes, wNumAxes, wMaxButtons;
    uint16_t szRegKey[32], szOEMVxD[260];
} JOYCAPSW;

static uint32_t buttons, pov = 0xFFFF, x = 32767, y = 32767, r = 32767, u = 32767;

static uint32_t check(uint32_t id)
{
    return id == 0 ? JOYERR_NOERROR : id < MAX_IDS ? JOYERR_UNPLUGGED : JOYERR_PARMS;
}

uint32_t joyGetNumDevs(void) { return MAX_IDS; }

uint32_t joyGetPos(uint32_t id, JOYINFO *ji)
{
    uint32_t ret = check(id);
    if (ret != JOYERR_NOERROR) return ret;
    ji->wXpos = x; ji->wYpos = y; ji->wZpos = 0; ji->wButtons = buttons & 0xF;
    return ret;
}

uint32_t joyGetPosEx(uint32_t id, JOYINFOEX *ji)
{
    uint32_t ret = check(id);
    if (ret != JOYERR_NOERROR) return ret;
    if (ji->dwSize < sizeof(JOYINFOEX)) return JOYERR_PARMS;
    /* As winmm does, only the axes dwFlags asks for (JOY_RETURNX 1, Y 2, R 8, U 0x10) are filled. */
    ji->dwXpos = ji->dwFlags & 1 ? x : 0; ji->dwYpos = ji->dwFlags & 2 ? y : 0; ji->dwZpos = 0;
    ji->dwRpos = ji->dwFlags & 8 ? r : 0; ji->dwUpos = ji->dwFlags & 0x10 ? u : 0; ji->dwVpos = 0;
    ji->dwButtons = buttons;
    ji->dwButtonNumber = 0;
    for (uint32_t b = buttons; b; b >>= 1) ji->dwButtonNumber += b & 1;
    ji->dwPOV = pov;
    return ret;
}

uint32_t joyGetDevCapsW(int32_t id, JOYCAPSW *caps, uint32_t cb)
{
    uint32_t ret = check((uint32_t)id);
    if (ret != JOYERR_NOERROR) return ret;
    if (cb < sizeof(JOYCAPSW)) return JOYERR_PARMS;
    memset(caps, 0, sizeof(JOYCAPSW));
    const char *name = "Stand-in joystick";
    for (int i = 0; name[i]; i++) caps->szPname[i] = (uint16_t)name[i];
    caps->wXmax = caps->wYmax = caps->wRmax = caps->wUmax = 65535;
    caps->wNumButtons = 10;
    caps->wMaxButtons = 32;
    caps->wPeriodMin = 10;
    caps->wPeriodMax = 1000;
    caps->wCaps = 0x2 | 0x4 | 0x10 | 0x20; /* R, U, POV, four-way POV */
    caps->wNumAxes = 4;
    caps->wMaxAxes = 6;
    return ret;
}

void joystick_stub_set(uint32_t newButtons, uint32_t newPov, uint32_t newX, uint32_t newY, uint32_t newR, uint32_t newU)
{
    buttons = newButtons; pov = newPov; x = newX; y = newY; r = newR; u = newU;
}
