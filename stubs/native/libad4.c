/* Stand-in for bmcm's native libad4 (the USB-PIO driver library), which no registry serves.
   It holds one attached USB-PIO board, "usb-pio:0", with three groups of eight digital lines.
   ad_set_line_direction sets a group's direction (set mask bits are inputs), ad_discrete_out
   latches a group's output value and ad_discrete_in reads the input pins of input lines and the
   latched value of output lines. Only a test's own call to usbpio_stub_set_inputs changes the
   input pins; usbpio_stub_output gives what was last written to a group (-1: never written). */
#include <errno.h>
#include <stdint.h>
#include <string.h>
#include <strings.h>

#define GROUPS 3
#define DIGITAL_IO 0x3000000
#define HANDLE 1

static uint32_t direction[GROUPS] = {0xFFFF, 0xFFFF, 0xFFFF};
static uint32_t pins[GROUPS];
static int32_t written[GROUPS] = {-1, -1, -1};

int32_t ad_open(const char *name)
{
    if (name && strncasecmp(name, "usb-pio:", 8) == 0 && strcmp(name + 8, "0") == 0)
        return HANDLE;
    errno = ENODEV;
    return -1;
}

int32_t ad_close(int32_t adh)
{
    return adh == HANDLE ? 0 : EINVAL;
}

/* The group (0-2) a digital channel names, or -1. */
static int group_of(int32_t adh, int32_t cha)
{
    int g = (cha & 0xFFFF) - 1;
    if (adh != HANDLE || (cha & 0xFF000000) != DIGITAL_IO || g < 0 || g >= GROUPS)
        return -1;
    return g;
}

int32_t ad_set_line_direction(int32_t adh, int32_t cha, uint32_t mask)
{
    int g = group_of(adh, cha);
    if (g < 0) return EINVAL;
    direction[g] = mask;
    return 0;
}

int32_t ad_discrete_in(int32_t adh, int32_t cha, uint32_t range, uint32_t *data)
{
    int g = group_of(adh, cha);
    if (g < 0 || !data) return EINVAL;
    uint32_t out = written[g] < 0 ? 0 : (uint32_t)written[g];
    *data = ((pins[g] & direction[g]) | (out & ~direction[g])) & 0xFF;
    return 0;
}

int32_t ad_discrete_out(int32_t adh, int32_t cha, uint32_t range, uint32_t data)
{
    int g = group_of(adh, cha);
    if (g < 0) return EINVAL;
    written[g] = (int32_t)(data & 0xFF);
    return 0;
}

void usbpio_stub_set_inputs(int32_t group, uint32_t value)
{
    if (group >= 1 && group <= GROUPS) pins[group - 1] = value & 0xFF;
}

int32_t usbpio_stub_output(int32_t group)
{
    return group >= 1 && group <= GROUPS ? written[group - 1] : -1;
}
