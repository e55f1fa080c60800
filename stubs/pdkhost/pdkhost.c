/*
 * Stand-in for the Windows DLL functions pdklib declares (kernel32, psapi.dll, wintrust.dll), which
 * cannot be had here. Mapped in with <dllmap> in pdklib.dll.config.
 * - INI files: GetPrivateProfileStringA, WritePrivateProfileStringA (sections and keys ignore case).
 * - Processes: GetVersion, GetVersionExA, CreateToolhelp32Snapshot, Process32First/Next,
 *   EnumProcesses, OpenProcess, EnumProcessModules, GetModuleFileNameExA, CloseHandle, over /proc;
 *   a process's file name is that of its executable (/proc/<pid>/exe).
 * - WinVerifyTrust: "osslsigncode verify" on the signed image (the file up to the end of its
 *   certificate table, as data appended after the signature is not part of it), trusting the CA
 *   certificates in the file WINTRUST_CAFILE names.
 */
#include <ctype.h>
#include <dirent.h>
#include <iconv.h>
#include <libgen.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/wait.h>
#include <unistd.h>

/* ---------- INI files ---------- */

#define MAX_LINES 4096
#define LINE 1024

static int read_lines(const char *file, char lines[][LINE])
{
    FILE *f = fopen(file, "r");
    int n = 0;
    if (!f) return 0;
    while (n < MAX_LINES && fgets(lines[n], LINE, f)) {
        lines[n][strcspn(lines[n], "\r\n")] = 0;
        n++;
    }
    fclose(f);
    return n;
}

static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* The section name of a "[name]" line, or NULL. */
static int section_of(const char *line, char *name)
{
    char copy[LINE];
    strcpy(copy, line);
    char *t = trim(copy);
    if (*t != '[' || !strchr(t, ']')) return 0;
    *strchr(t, ']') = 0;
    strcpy(name, trim(t + 1));
    return 1;
}

/* Splits "key=value"; 0 for other lines. */
static int key_of(const char *line, char *key, char *value)
{
    const char *eq = strchr(line, '=');
    char copy[LINE];
    if (!eq || *trim(strcpy(copy, line)) == ';') return 0;
    strncpy(copy, line, eq - line);
    copy[eq - line] = 0;
    strcpy(key, trim(copy));
    strcpy(copy, eq + 1);
    strcpy(value, trim(copy));
    return 1;
}

/* Appends a string and its NUL to the buffer while it fits; returns the new length. */
static unsigned append(char *buf, unsigned used, unsigned size, const char *s)
{
    size_t len = strlen(s);
    if (size < 2 || used + len + 2 > size) return used;
    memcpy(buf + used, s, len + 1);
    return used + len + 1;
}

unsigned GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                  char *buf, unsigned size, const char *file)
{
    static char lines[MAX_LINES][LINE];
    char current[LINE] = "", k[LINE], v[LINE];
    int n = read_lines(file, lines), in = 0;
    unsigned used = 0;
    if (!buf || size == 0) return 0;
    buf[0] = 0;
    for (int i = 0; i < n; i++) {
        if (section_of(lines[i], current)) {
            in = section && strcasecmp(current, section) == 0;
            if (!section) used = append(buf, used, size, current);
            continue;
        }
        if (!in || !key_of(lines[i], k, v)) continue;
        if (!key) used = append(buf, used, size, k);
        else if (strcasecmp(k, key) == 0) {
            strncpy(buf, v, size - 1);
            buf[size - 1] = 0;
            return strlen(buf);
        }
    }
    if (!section || !key) {           /* lists end with a second NUL */
        buf[used] = 0;
        return used ? used - 1 : 0;
    }
    strncpy(buf, def ? def : "", size - 1);
    buf[size - 1] = 0;
    return strlen(buf);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    static char lines[MAX_LINES][LINE];
    char current[LINE] = "", k[LINE], v[LINE];
    int n = read_lines(file, lines), in = 0, found_section = 0, done = 0;
    FILE *f;
    if (!section) return 0;
    f = fopen(file, "w");
    if (!f) return 0;
    for (int i = 0; i < n; i++) {
        if (section_of(lines[i], current)) {
            if (in && !done && key && value) { fprintf(f, "%s=%s\n", key, value); done = 1; }
            in = strcasecmp(current, section) == 0;
            found_section |= in;
            if (in && !key) continue;            /* the whole section goes */
            fprintf(f, "%s\n", lines[i]);
            continue;
        }
        if (in && !key) continue;
        if (in && key_of(lines[i], k, v) && strcasecmp(k, key) == 0) {
            if (value && !done) fprintf(f, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        fprintf(f, "%s\n", lines[i]);
    }
    if (key && value && !done) {
        if (!found_section) fprintf(f, "[%s]\n", section);
        fprintf(f, "%s=%s\n", key, value);
    }
    fclose(f);
    return 1;
}

/* ---------- processes ---------- */

typedef struct {
    uint32_t dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber, dwPlatformId;
    char szCSDVersion[128];
} OSVERSIONINFOA;

typedef struct {
    uint32_t dwSize, cntUsage, th32ProcessID, th32DefaultHeapID, th32ModuleID, cntThreads,
             th32ParentProcessID, pcPriClassBase, dwFlags;
    char szExeFile[260];
} PROCESSENTRY32;

uint32_t GetVersion(void) { return 0x1DB10106; }  /* 6.1, build 7601, NT (high bit clear) */

int GetVersionExA(OSVERSIONINFOA *info)
{
    info->dwMajorVersion = 6;
    info->dwMinorVersion = 1;
    info->dwBuildNumber = 7601;
    info->dwPlatformId = 2;                        /* VER_PLATFORM_WIN32_NT */
    info->szCSDVersion[0] = 0;
    return 1;
}

static int list_pids(int *pids, int max)
{
    DIR *d = opendir("/proc");
    struct dirent *e;
    int n = 0;
    if (!d) return 0;
    while ((e = readdir(d)) && n < max)
        if (isdigit((unsigned char)e->d_name[0])) pids[n++] = atoi(e->d_name);
    closedir(d);
    return n;
}

static int exe_path(int pid, char *path, size_t size)
{
    char link[64];
    snprintf(link, sizeof link, "/proc/%d/exe", pid);
    ssize_t len = readlink(link, path, size - 1);
    if (len < 0) return 0;
    path[len] = 0;
    return (int)len;
}

#define MAX_PIDS 32768
static struct { int used, next, count; int pids[MAX_PIDS]; } snapshot;

int CreateToolhelp32Snapshot(int flags, int pid)
{
    snapshot.count = list_pids(snapshot.pids, MAX_PIDS);
    snapshot.next = 0;
    snapshot.used = 1;
    return 0x5000;                                 /* the one snapshot handle */
}

int Process32Next(int handle, PROCESSENTRY32 *entry)
{
    char path[4096], stat[64];
    while (handle == 0x5000 && snapshot.next < snapshot.count) {
        int pid = snapshot.pids[snapshot.next++];
        if (!exe_path(pid, path, sizeof path)) continue;
        memset(entry->szExeFile, 0, sizeof entry->szExeFile);
        strncpy(entry->szExeFile, basename(path), sizeof entry->szExeFile - 1);
        entry->th32ProcessID = pid;
        entry->th32ParentProcessID = 0;
        snprintf(stat, sizeof stat, "/proc/%d/stat", pid);
        FILE *f = fopen(stat, "r");
        if (f) {
            char line[1024];
            if (fgets(line, sizeof line, f) && strrchr(line, ')'))
                sscanf(strrchr(line, ')') + 2, "%*c %u", &entry->th32ParentProcessID);
            fclose(f);
        }
        return 1;
    }
    return 0;
}

int Process32First(int handle, PROCESSENTRY32 *entry)
{
    snapshot.next = 0;
    return Process32Next(handle, entry);
}

int EnumProcesses(int *ids, int cb, int *needed)
{
    static int pids[MAX_PIDS];
    int n = list_pids(pids, MAX_PIDS), fit = cb / 4 < n ? cb / 4 : n;
    memcpy(ids, pids, fit * 4);
    *needed = fit * 4;
    return 1;
}

/* A process handle is its pid. */
int OpenProcess(int access, int inherit, int pid)
{
    char path[4096];
    return exe_path(pid, path, sizeof path) ? pid : 0;
}

int CloseHandle(int handle) { return 1; }

int EnumProcessModules(int process, int *module, int cb, int *needed)
{
    if (cb >= 4) *module = process;
    *needed = 4;
    return 1;
}

int GetModuleFileNameExA(int process, int module, char *name, int size)
{
    char path[4096];
    int len = exe_path(process, path, sizeof path);
    if (!len || size <= 0) return 0;
    if (len >= size) len = size - 1;
    memcpy(name, path, len);
    name[len] = 0;
    return len;
}

/* ---------- WinVerifyTrust ---------- */

typedef struct { uint32_t cbStruct; const uint16_t *pcwszFilePath; void *hFile; void *pgKnownSubject; } WINTRUST_FILE_INFO;
typedef struct {
    uint32_t cbStruct; void *pPolicyCallbackData; void *pSIPClientData; uint32_t dwUIChoice, fdwRevocationChecks, dwUnionChoice;
    WINTRUST_FILE_INFO *pFile;
} WINTRUST_DATA;

#define TRUST_E_NOSIGNATURE 0x800B0100u

/* Copies the PE image up to the end of its certificate table into out; 0 when unsigned. */
static int signed_image(const char *file, const char *out)
{
    FILE *in = fopen(file, "rb");
    unsigned char header[4096];
    size_t got;
    if (!in) return 0;
    got = fread(header, 1, sizeof header, in);
    uint32_t pe = got > 0x40 ? *(uint32_t *)(header + 0x3C) : 0;
    if (pe + 24 + 2 > got || memcmp(header + pe, "PE\0\0", 4) != 0) { fclose(in); return 0; }
    uint16_t magic = *(uint16_t *)(header + pe + 24);
    uint32_t dirs = pe + 24 + (magic == 0x20B ? 112 : 96);
    if (dirs + 5 * 8 > got) { fclose(in); return 0; }
    uint32_t offset = *(uint32_t *)(header + dirs + 4 * 8), size = *(uint32_t *)(header + dirs + 4 * 8 + 4);
    if (!offset || !size) { fclose(in); return 0; }
    FILE *o = fopen(out, "wb");
    char chunk[65536];
    long left = (long)offset + size;
    fseek(in, 0, SEEK_SET);
    while (o && left > 0 && (got = fread(chunk, 1, left < (long)sizeof chunk ? left : sizeof chunk, in)) > 0) {
        fwrite(chunk, 1, got, o);
        left -= got;
    }
    if (o) fclose(o);
    fclose(in);
    return o && left == 0;
}

uint32_t WinVerifyTrust(void *hwnd, void *action, WINTRUST_DATA *data)
{
    char file[4096], image[] = "/tmp/wintrust-XXXXXX";
    int status = -1;
    size_t units = 0;
    if (!data || !data->pFile || !data->pFile->pcwszFilePath) return TRUST_E_NOSIGNATURE;
    /* The path comes as UTF-16; the file system here takes UTF-8. */
    while (data->pFile->pcwszFilePath[units]) units++;
    char *in = (char *)data->pFile->pcwszFilePath, *out = file;
    size_t inleft = units * 2, outleft = sizeof file - 1;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");
    if (cd == (iconv_t)-1) return TRUST_E_NOSIGNATURE;
    size_t done = iconv(cd, &in, &inleft, &out, &outleft);
    iconv_close(cd);
    if (done == (size_t)-1) return TRUST_E_NOSIGNATURE;
    *out = 0;
    int fd = mkstemp(image);
    if (fd < 0) return TRUST_E_NOSIGNATURE;
    close(fd);
    if (signed_image(file, image)) {
        pid_t child = fork();
        if (child == 0) {
            const char *ca = getenv("WINTRUST_CAFILE");
            freopen("/dev/null", "w", stdout);
            freopen("/dev/null", "w", stderr);
            if (ca && *ca) execlp("osslsigncode", "osslsigncode", "verify", "-CAfile", ca, "-in", image, (char *)NULL);
            else execlp("osslsigncode", "osslsigncode", "verify", "-in", image, (char *)NULL);
            _exit(127);
        }
        if (child > 0) waitpid(child, &status, 0);
    }
    unlink(image);
    return status == 0 ? 0 : TRUST_E_NOSIGNATURE;
}
