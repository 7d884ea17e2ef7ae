/* Stand-in for AutoCAD's native accore.dll (Windows), as libaccore.so for Mono: acedCommandS, which runs a
   command from code. Its string tokens (RTSTR ... RTNONE) go, joined by '\n', to the host (AcadStandIn.Host),
   which registers itself with acadstandin_set_command_callback at start. */
#include <stdarg.h>
#include <stdint.h>
#include <stdlib.h>

#define RTNONE 5000
#define RTSTR 5005
#define RTERROR (-5001)

typedef int (*standin_command_callback)(const uint16_t *text);
static standin_command_callback callback;

void acadstandin_set_command_callback(standin_command_callback cb) { callback = cb; }

int acedCommandS(int type, ...)
{
    va_list ap;
    size_t cap = 256, len = 0;
    uint16_t *buf = malloc(cap * sizeof(uint16_t));
    int first = 1, rc;
    va_start(ap, type);
    while (type == RTSTR)
    {
        const uint16_t *s = va_arg(ap, const uint16_t *);
        if (!first) buf[len++] = '\n';
        first = 0;
        for (; s && *s; s++)
        {
            if (len + 2 >= cap) buf = realloc(buf, (cap *= 2) * sizeof(uint16_t));
            buf[len++] = *s;
        }
        if (len + 2 >= cap) buf = realloc(buf, (cap *= 2) * sizeof(uint16_t));
        type = va_arg(ap, int);
    }
    va_end(ap);
    buf[len] = 0;
    rc = (type == RTNONE && callback) ? callback(buf) : RTERROR;
    free(buf);
    return rc;
}
