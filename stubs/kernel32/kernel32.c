/*
 * Stand-in for the three KERNEL32.DLL calls the programs make, for running under Mono on Linux:
 * GetPrivateProfileStringA and WritePrivateProfileStringA (RegAccess7's .sreg INI file) and
 * GetDriveType (fwWatcher's choice of drives to watch). Each program's App.config maps
 * KERNEL32.DLL to this library with a Mono dllmap.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* A Windows path as a Linux one: every '\' read as '/'. */
static char *unix_path(const char *name)
{
    char *p = strdup(name ? name : "");
    for (char *c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

/* The text between s and e, blanks trimmed at both ends, into out (size n). */
static void trim_copy(const char *s, const char *e, char *out, size_t n)
{
    while (s < e && isspace((unsigned char)*s))
        s++;
    while (e > s && isspace((unsigned char)e[-1]))
        e--;
    size_t len = (size_t)(e - s) < n - 1 ? (size_t)(e - s) : n - 1;
    memcpy(out, s, len);
    out[len] = '\0';
}

/* "[name]" gives 1 and the name; any other line gives 0. */
static int section_of(const char *line, char *name, size_t n)
{
    const char *s = line;
    while (isspace((unsigned char)*s))
        s++;
    const char *e = strchr(s, ']');
    if (*s != '[' || !e)
        return 0;
    trim_copy(s + 1, e, name, n);
    return 1;
}

/* "key=value" gives 1 with the key and where its value starts; any other line gives 0. */
static int key_of(const char *line, char *key, size_t n, const char **value)
{
    const char *eq = strchr(line, '=');
    if (!eq)
        return 0;
    trim_copy(line, eq, key, n);
    *value = eq + 1;
    return 1;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    const char *found = def ? def : "";
    char value[4096] = "", line[4096], name[1024];
    int in_app = 0;
    char *path = unix_path(file);
    FILE *f = fopen(path, "r");
    free(path);
    if (f) {
        while (fgets(line, sizeof line, f)) {
            const char *v;
            if (section_of(line, name, sizeof name))
                in_app = strcasecmp(name, app) == 0;
            else if (in_app && key_of(line, name, sizeof name, &v) && strcasecmp(name, key) == 0) {
                trim_copy(v, v + strlen(v), value, sizeof value);
                found = value;
                break;
            }
        }
        fclose(f);
    }
    if (size <= 0)
        return 0;
    int len = (int)strlen(found) < size - 1 ? (int)strlen(found) : size - 1;
    memcpy(buf, found, len);
    buf[len] = '\0';
    return len;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *val, const char *file)
{
    char line[4096], name[1024];
    char *path = unix_path(file);
    FILE *in = fopen(path, "r");
    size_t cap = 4096, len = 0;
    char *out = malloc(cap);
    int in_app = 0, seen_app = 0, done = 0;
    out[0] = '\0';

#define PUT(text) do { size_t l_ = strlen(text); \
        while (len + l_ + 1 > cap) out = realloc(out, cap *= 2); \
        memcpy(out + len, text, l_ + 1); len += l_; } while (0)
#define PUT_KEY() do { PUT(key); PUT("="); PUT(val ? val : ""); PUT("\n"); done = 1; } while (0)

    while (in && fgets(line, sizeof line, in)) {
        const char *v;
        if (section_of(line, name, sizeof name)) {
            if (in_app && !done)
                PUT_KEY();
            in_app = strcasecmp(name, app) == 0;
            seen_app |= in_app;
        } else if (in_app && key_of(line, name, sizeof name, &v) && strcasecmp(name, key) == 0) {
            if (!done)
                PUT_KEY();
            continue;
        }
        PUT(line);
        if (line[strlen(line) - 1] != '\n')
            PUT("\n");
    }
    if (in)
        fclose(in);
    if (!done) {
        if (!seen_app) {
            PUT("[");
            PUT(app);
            PUT("]\n");
        }
        PUT_KEY();
    }
    FILE *f = fopen(path, "w");
    free(path);
    int ok = f && fputs(out, f) >= 0;
    if (f)
        ok = fclose(f) == 0 && ok;
    free(out);
    return ok;
}

enum { DRIVE_UNKNOWN, DRIVE_NO_ROOT_DIR, DRIVE_REMOVABLE, DRIVE_FIXED, DRIVE_REMOTE,
       DRIVE_CDROM, DRIVE_RAMDISK };

static int in_list(const char *type, const char *const *list)
{
    for (; *list; list++)
        if (strcmp(type, *list) == 0)
            return 1;
    return 0;
}

/* /proc/mounts writes a blank in a mount point as \040: undo that octal escape. */
static void unescape(char *s)
{
    char *o = s;
    for (; *s; s++, o++) {
        if (s[0] == '\\' && s[1] >= '0' && s[1] <= '7' && s[2] && s[3]) {
            *o = (char)((s[1] - '0') * 64 + (s[2] - '0') * 8 + (s[3] - '0'));
            s += 3;
        } else {
            *o = *s;
        }
    }
    *o = '\0';
}

int GetDriveType(const char *root)
{
    static const char *const disk[] = { "ext2", "ext3", "ext4", "xfs", "btrfs", "jfs", "reiserfs",
        "f2fs", "vfat", "exfat", "ntfs", "ntfs3", "fuseblk", "zfs", "overlay", NULL };
    static const char *const remote[] = { "nfs", "nfs4", "cifs", "smb3", "smbfs", "9p",
        "sshfs", "fuse.sshfs", "afs", NULL };
    static const char *const ram[] = { "tmpfs", "ramfs", NULL };
    static const char *const cd[] = { "iso9660", "udf", NULL };
    char *want = unix_path(root);
    size_t n = strlen(want);
    while (n > 1 && want[n - 1] == '/')
        want[--n] = '\0';
    char dev[4096], dir[4096], type[256];
    int result = DRIVE_NO_ROOT_DIR;
    FILE *f = fopen("/proc/mounts", "r");
    while (f && fscanf(f, "%4095s %4095s %255s%*[^\n]", dev, dir, type) == 3) {
        unescape(dir);
        if (strcmp(dir, want) != 0)
            continue;
        /* A later line for the same mount point covers the earlier one. */
        result = in_list(type, disk) ? DRIVE_FIXED : in_list(type, remote) ? DRIVE_REMOTE
               : in_list(type, ram) ? DRIVE_RAMDISK : in_list(type, cd) ? DRIVE_CDROM
               : DRIVE_UNKNOWN;
    }
    if (f)
        fclose(f);
    free(want);
    return result;
}
