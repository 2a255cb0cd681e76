/* Stand-in for the Windows API functions that CyreRia and ObraDex call (kernel32.dll's
 * GetPrivateProfileStringA and advapi32.dll's SetServiceStatus), and the TalleVik library's
 * GetCurrentThread / WaitForSingleObject, reached under Mono through a dllmap in each program's
 * App.config (TalleVik.dll.config). GetPrivateProfileStringA reads real INI files; "\" in a path
 * is taken as "/". SetServiceStatus belongs to the service manager, which this machine lacks: it
 * only answers success. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <time.h>

#define LINE_MAX_LEN 4096

static void map_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i + 1 < size; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = 0;
    return s;
}

/* On "[name]" returns 1 and points *name at the name. */
static int section_line(char *line, char **name)
{
    char *s = trim(line), *close;
    if (*s != '[' || !(close = strchr(s, ']')))
        return 0;
    *close = 0;
    *name = trim(s + 1);
    return 1;
}

/* On "key=value" returns 1 and splits the line. */
static int key_line(char *line, char **key, char **value)
{
    char *s = trim(line), *eq = strchr(s, '=');
    if (!eq || *s == ';')
        return 0;
    *eq = 0;
    *key = trim(s);
    *value = trim(eq + 1);
    return 1;
}

/* Copies what fits into the buffer and returns the count of characters copied: strings reach
 * here as UTF-8, where a character may take more than one byte. */
static int copy_out(const char *value, char *ret, int size)
{
    int n = (int)strlen(value), i, chars = 0;
    if (size <= 0)
        return 0;
    if (n > size - 1)
        for (n = size - 1; n > 0 && (value[n] & 0xC0) == 0x80; n--)
            ;
    memcpy(ret, value, n);
    ret[n] = 0;
    for (i = 0; i < n; i++)
        chars += (value[i] & 0xC0) != 0x80;
    return chars;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char path[LINE_MAX_LEN], line[LINE_MAX_LEN], *name, *k, *v;
    int in_section = 0, n;
    FILE *f;

    map_path(file ? file : "", path, sizeof path);
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        if (section_line(line, &name))
            in_section = strcasecmp(name, app) == 0;
        else if (in_section && key_line(line, &k, &v) && strcasecmp(k, key) == 0) {
            n = (int)strlen(v);
            if (n >= 2 && (v[0] == '"' || v[0] == '\'') && v[n - 1] == v[0]) {
                v[n - 1] = 0;
                v++;
            }
            fclose(f);
            return copy_out(v, ret, size);
        }
    }
    if (f)
        fclose(f);
    snprintf(line, sizeof line, "%s", def ? def : "");
    n = (int)strlen(line);
    while (n > 0 && line[n - 1] == ' ')
        line[--n] = 0;
    return copy_out(line, ret, size);
}

int SetServiceStatus(void *handle, void *status)
{
    return 1;
}

/* The current thread's pseudo-handle, as on Windows. */
void *GetCurrentThread(void)
{
    return (void *)(long)-2;
}

/* A thread is signalled only when it ends, so waiting on the current thread lasts the whole
 * timeout (WAIT_TIMEOUT); other handles are not kept here (WAIT_FAILED). */
int WaitForSingleObject(void *handle, int ms)
{
    struct timespec t;
    if (handle != (void *)(long)-2 || ms < 0)
        return -1;
    t.tv_sec = ms / 1000;
    t.tv_nsec = (long)(ms % 1000) * 1000000;
    nanosleep(&t, NULL);
    return 0x102;
}
