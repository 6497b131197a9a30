/* Stand-in for the three Windows kernel32 calls that CONVTRM3.vb declares (GetComputerNameA,
   GetPrivateProfileStringA, WritePrivateProfileStringA), built as libkernel32.so beside the exe
   off Windows. Called as Windows declares them: ANSI string buffers, sizes and results of 32 bits,
   GetComputerNameA's size through a pointer. */
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

static void copy_cut(char *buf, uint32_t size, const char *s)
{
    if (size == 0) return;
    strncpy(buf, s, size - 1);
    buf[size - 1] = 0;
}

/* The computer name is the host name cut to 15 characters, as a NetBIOS name is. On return *size
   holds its length; when the buffer is too small it holds the size needed, and 0 is returned. */
int32_t GetComputerNameA(char *buf, uint32_t *size)
{
    char host[256] = "";
    gethostname(host, sizeof host - 1);
    host[15] = 0;
    if (*size <= strlen(host)) {
        *size = strlen(host) + 1;
        return 0;
    }
    *size = strlen(strcpy(buf, host));
    return 1;
}

/* Windows path to this machine's: "\" becomes "/", the file name matched without regard to case. */
static void real_path(const char *win, char *out, size_t n)
{
    char dir[4096];
    char *slash;
    DIR *d;
    struct dirent *e;
    snprintf(out, n, "%s", win);
    for (char *p = out; *p; p++) if (*p == '\\') *p = '/';
    slash = strrchr(out, '/');
    snprintf(dir, sizeof dir, "%.*s", slash ? (int)(slash - out) + 1 : 2, slash ? out : "./");
    if (!(d = opendir(dir))) return;
    while ((e = readdir(d)))
        if (!strcasecmp(e->d_name, slash ? slash + 1 : out)) {
            snprintf(out, n, "%s%s", dir, e->d_name);
            break;
        }
    closedir(d);
}

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* Reads the file into lines (line ends dropped); returns the count, or -1 when it cannot be read. */
static int read_lines(const char *path, char ***lines)
{
    FILE *f = fopen(path, "r");
    char line[4096];
    int n = 0;
    *lines = NULL;
    if (!f) return -1;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        *lines = realloc(*lines, (n + 1) * sizeof **lines);
        (*lines)[n++] = strdup(line);
    }
    fclose(f);
    return n;
}

/* Index of the section's header line, or -1; *end is the line after its last non-blank line. */
static int find_section(char **lines, int n, const char *section, int *end)
{
    char tmp[4096];
    int start = -1;
    for (int i = 0; i < n; i++) {
        char *t = trim(strcpy(tmp, lines[i]));
        if (*t == '[') {
            if (start >= 0) break;
            t[strcspn(t, "]")] = 0;
            if (!strcasecmp(trim(t + 1), section)) start = *end = i + 1;
        } else if (start >= 0 && *t) *end = i + 1;
    }
    return start - (start >= 0);
}

/* Index of the key's line inside the section, or -1; *value points into tmp. */
static int find_key(char **lines, int from, int to, const char *key, char *tmp, char **value)
{
    for (int i = from; i < to; i++) {
        char *eq;
        strcpy(tmp, lines[i]);
        if (!(eq = strchr(tmp, '='))) continue;
        *eq = 0;
        if (!strcasecmp(trim(tmp), key)) {
            *value = trim(eq + 1);
            return i;
        }
    }
    return -1;
}

uint32_t GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buf,
                                  uint32_t size, const char *file)
{
    char path[4096], tmp[4096];
    char **lines;
    char *value = (char *)def;
    int end = 0, n, sec;
    real_path(file, path, sizeof path);
    n = read_lines(path, &lines);
    if ((sec = find_section(lines, n, section, &end)) >= 0)
        find_key(lines, sec + 1, end, key, tmp, &value);
    copy_cut(buf, size, value);
    for (int i = 0; i < n; i++) free(lines[i]);
    free(lines);
    return strlen(buf);
}

int32_t WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                                   const char *file)
{
    char path[4096], tmp[4096], line[4096];
    char **lines;
    char *old;
    int end = 0, n, sec, at;
    FILE *f;
    real_path(file, path, sizeof path);
    if ((n = read_lines(path, &lines)) < 0) n = 0;
    snprintf(line, sizeof line, "%s=%s", key, value);
    sec = find_section(lines, n, section, &end);
    at = sec < 0 ? -1 : find_key(lines, sec + 1, end, key, tmp, &old);
    if (!(f = fopen(path, "w"))) return 0;
    for (int i = 0; i < n; i++) {
        if (i == end && sec >= 0 && at < 0) fprintf(f, "%s\r\n", line);
        fprintf(f, "%s\r\n", i == at ? line : lines[i]);
        free(lines[i]);
    }
    if (sec < 0) fprintf(f, "[%s]\r\n%s\r\n", section, line);
    else if (end == n && at < 0) fprintf(f, "%s\r\n", line);
    free(lines);
    fclose(f);
    return 1;
}
