/* Stand-in for the native fingerprint template library (ZKFingerObj.dll) that TalleVik calls:
   the four exports the library declares, with no biometrics. A template carries its length
   big-endian in bytes 8 and 9, as the library reads it; a template is accepted when that length
   covers its header and is passed on unchanged. Built by TalleVik.csproj with gcc and reached
   through the dllmap in TalleVik.dll.config. */
#include <string.h>

#define MAX_TEMPLATE 2048

static int template_length(const unsigned char *t)
{
    int n;
    if (!t) /* WriteCard passes its later templates unchecked: none given is none to write */
        return 0;
    n = t[8] << 8 | t[9];
    return n >= 10 && n <= MAX_TEMPLATE ? n : 0;
}

int BiokeyTemplateLength_(unsigned char *t)
{
    return template_length(t);
}

/* Copies the template into result at the offset that result's first 4 bytes hold (a header the
   caller keeps in front of it; 0 when the buffer comes zeroed) and returns its length, 0 when it
   is refused. */
int TestTemplate41_(unsigned char *t, unsigned char *result)
{
    int n = template_length(t), at;
    memcpy(&at, result, 4);
    if (n == 0 || at < 0 || at > MAX_TEMPLATE) return 0;
    memmove(result + at, t, n);
    return n;
}

int TestTemplate_(unsigned char *t, unsigned char *result)
{
    return TestTemplate41_(t, result);
}

/* Cuts the template to len bytes and records the new length in it. */
int SetBiokeyTemplateLen_(unsigned char *t, int len)
{
    if (template_length(t) == 0 || len < 10 || len > template_length(t)) return 0;
    t[8] = (unsigned char)(len >> 8);
    t[9] = (unsigned char)len;
    return len;
}
