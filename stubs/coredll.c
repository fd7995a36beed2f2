/* Stand-in for coredll.dll, the Windows CE system library, for running CReg off the device.
 * Built as libcoredll.so. It keeps a registry on disk under $COREDLL_REGISTRY (else ./registry):
 * a folder for each root and each key, a file for each value holding its type (4 bytes) and data.
 * Only the functions that CReg calls. ActivateDevice loads no driver: the device manager is not
 * rebuilt. */
#define _XOPEN_SOURCE 700
#include <dirent.h>
#include <errno.h>
#include <ftw.h>
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_WRITE_FAULT 29

static const char *roots[] = { "HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE", "HKEY_USERS" };
static char **handles; /* the folder of each key opened, at its handle less one */
static int nhandles;
static intptr_t devices;

/* The folder of sub under hkey's key, with its backslashes as separators, or NULL for an unknown
 * handle. The roots lie in the registry folder. */
static char *path_at(intptr_t hkey, const char *sub)
{
    const char *dir = getenv("COREDLL_REGISTRY");
    uint32_t low = (uint32_t)hkey;
    char *p, *s;
    size_t n;
    if (!dir || !*dir)
        dir = "registry";
    if (!sub)
        sub = "";
    if (low >= 0x80000000u && low <= 0x80000003u) {
        n = strlen(dir) + strlen(roots[low - 0x80000000u]) + strlen(sub) + 3;
        p = malloc(n);
        snprintf(p, n, "%s/%s/", dir, roots[low - 0x80000000u]);
    } else if (hkey > 0 && hkey <= nhandles && handles[hkey - 1]) {
        n = strlen(handles[hkey - 1]) + strlen(sub) + 2;
        p = malloc(n);
        snprintf(p, n, "%s/", handles[hkey - 1]);
    } else
        return NULL;
    for (s = p + strlen(p); *sub; sub++)
        *s++ = *sub == '\\' ? '/' : *sub;
    *s = 0;
    return p;
}

static int is_dir(const char *path)
{
    struct stat st;
    return stat(path, &st) == 0 && S_ISDIR(st.st_mode);
}

/* A new handle that owns path. */
static intptr_t new_handle(char *path)
{
    handles = realloc(handles, sizeof(char *) * (nhandles + 1));
    handles[nhandles] = path;
    return ++nhandles;
}

static int mkdirs(char *path)
{
    char *s;
    for (s = path + 1; *s; s++)
        if (*s == '/') {
            *s = 0;
            mkdir(path, 0755);
            *s = '/';
        }
    return mkdir(path, 0755) == 0 || errno == EEXIST ? 0 : ERROR_WRITE_FAULT;
}

int RegCreateKeyEx(intptr_t hkey, const char *sub, int reserved, char *cls, int options, int sam,
                   void *security, intptr_t *result, int *disposition)
{
    char *path = path_at(hkey, sub);
    int existed, ret;
    if (!path)
        return ERROR_INVALID_HANDLE;
    existed = is_dir(path);
    ret = mkdirs(path);
    if (ret) {
        free(path);
        return ret;
    }
    *result = new_handle(path);
    *disposition = existed ? 2 : 1;
    return 0;
}

int RegOpenKeyEx(intptr_t hkey, const char *sub, int options, int sam, intptr_t *result)
{
    char *path = path_at(hkey, sub);
    if (!path)
        return ERROR_INVALID_HANDLE;
    if (!is_dir(path)) {
        free(path);
        return ERROR_FILE_NOT_FOUND;
    }
    *result = new_handle(path);
    return 0;
}

int RegCloseKey(intptr_t hkey)
{
    if (hkey <= 0 || hkey > nhandles || !handles[hkey - 1])
        return ERROR_INVALID_HANDLE;
    free(handles[hkey - 1]);
    handles[hkey - 1] = NULL;
    return 0;
}

int RegFlushKey(intptr_t hkey)
{
    char *path = path_at(hkey, "");
    free(path);
    return path ? 0 : ERROR_INVALID_HANDLE;
}

int RegSetValueEx(intptr_t hkey, const char *name, int reserved, int type, const unsigned char *data, int size)
{
    char *path = path_at(hkey, name);
    FILE *f;
    int ok;
    if (!path)
        return ERROR_INVALID_HANDLE;
    f = fopen(path, "wb");
    free(path);
    if (!f)
        return ERROR_WRITE_FAULT;
    ok = fwrite(&type, 4, 1, f) == 1 && (size <= 0 || fwrite(data, size, 1, f) == 1);
    return fclose(f) == 0 && ok ? 0 : ERROR_WRITE_FAULT;
}

int RegQueryValueEx(intptr_t hkey, const char *name, void *reserved, int *type, unsigned char *data, int *size)
{
    char *path = path_at(hkey, name);
    FILE *f;
    long length;
    if (!path)
        return ERROR_INVALID_HANDLE;
    f = is_dir(path) ? NULL : fopen(path, "rb");
    free(path);
    if (!f)
        return ERROR_FILE_NOT_FOUND;
    fseek(f, 0, SEEK_END);
    length = ftell(f) - 4;
    fseek(f, 0, SEEK_SET);
    fread(type, 4, 1, f);
    if (data && *size < length) {
        fclose(f);
        *size = length;
        return ERROR_MORE_DATA;
    }
    if (data)
        fread(data, 1, length, f);
    fclose(f);
    *size = length;
    return 0;
}

int RegDeleteValue(intptr_t hkey, const char *name)
{
    char *path = path_at(hkey, name);
    int ret;
    if (!path)
        return ERROR_INVALID_HANDLE;
    ret = is_dir(path) || unlink(path) != 0 ? ERROR_FILE_NOT_FOUND : 0;
    free(path);
    return ret;
}

static int remove_entry(const char *path, const struct stat *st, int flag, struct FTW *ftw)
{
    return remove(path);
}

/* Removes the key with its values and all its subkeys, as Windows CE does. */
int RegDeleteKey(intptr_t hkey, const char *sub)
{
    char *path = path_at(hkey, sub);
    int ret;
    if (!path)
        return ERROR_INVALID_HANDLE;
    ret = !is_dir(path) ? ERROR_FILE_NOT_FOUND
        : nftw(path, remove_entry, 16, FTW_DEPTH | FTW_PHYS) != 0 ? ERROR_WRITE_FAULT : 0;
    free(path);
    return ret;
}

static int by_name(const void *a, const void *b)
{
    return strcmp(*(char *const *)a, *(char *const *)b);
}

/* The subkey at index in sorted order, as UTF-16LE with its terminator; the capacity and the
 * length written back are in characters. */
int RegEnumKeyEx(intptr_t hkey, int index, char *name, int *length, int reserved, char *cls,
                 int *clslength, int lastwrite)
{
    char *path = path_at(hkey, ""), *child, **names = NULL;
    int count = 0, ret = ERROR_NO_MORE_ITEMS, i;
    DIR *dir;
    struct dirent *e;
    if (!path)
        return ERROR_INVALID_HANDLE;
    dir = opendir(path);
    while (dir && (e = readdir(dir))) {
        if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, ".."))
            continue;
        child = path_at(hkey, e->d_name);
        if (is_dir(child)) {
            names = realloc(names, sizeof(char *) * (count + 1));
            names[count++] = strdup(e->d_name);
        }
        free(child);
    }
    if (dir)
        closedir(dir);
    qsort(names, count, sizeof(char *), by_name);
    if (index >= 0 && index < count) {
        iconv_t cd = iconv_open("UTF-16LE", "UTF-8");
        char *in = names[index], *out = name;
        size_t inleft = strlen(in) + 1, outleft = *length * 2;
        ret = iconv(cd, &in, &inleft, &out, &outleft) == (size_t)-1 ? ERROR_MORE_DATA : 0;
        iconv_close(cd);
        if (ret == 0)
            *length = (out - name) / 2 - 1;
    }
    for (i = 0; i < count; i++)
        free(names[i]);
    free(names);
    free(path);
    return ret;
}

/* No driver is loaded: a new handle when HKLM\devkey holds a Dll value, else 0. */
intptr_t ActivateDevice(const char *devkey, int clientinfo)
{
    char *key = path_at(0x80000002, devkey), *dll = malloc(strlen(key) + 5);
    intptr_t ret;
    sprintf(dll, "%s/Dll", key);
    ret = access(dll, F_OK) == 0 && !is_dir(dll) ? ++devices : 0;
    free(dll);
    free(key);
    return ret;
}
