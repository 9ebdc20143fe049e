/* Stand-in for the native pdf2tif.dll the VB parts declare: built as libpdf2tif.so.
   PDFExtractToTIFF writes the first page's first embedded image to Dest as TIFF by running
   poppler-utils' pdfimages; the options and the licence key are only kept. */
#define _GNU_SOURCE
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

#define MAX_OPTIONS 32

static char *option_keys[MAX_OPTIONS];
static char *option_values[MAX_OPTIONS];
static int option_count;
static char *license_key;

void PDFExtractToTIFF_SetLicenseKey(const char *code)
{
    free(license_key);
    license_key = strdup(code ? code : "");
}

void PDFExtractToTIFF_SetOptions(const char *key, const char *value)
{
    int i;
    for (i = 0; i < option_count && strcmp(option_keys[i], key) != 0; i++)
        ;
    if (i == MAX_OPTIONS)
        return;
    if (i == option_count) {
        option_keys[i] = strdup(key);
        option_count++;
    } else {
        free(option_values[i]);
    }
    option_values[i] = strdup(value ? value : "");
}

/* Runs pdfimages on page 1 into dir/img-NNN.tif; returns its exit status or -1. */
static int run_pdfimages(const char *source, const char *prefix, const char *ownerpw, const char *userpw)
{
    const char *argv[16];
    int n = 0, status;
    pid_t pid;
    argv[n++] = "pdfimages";
    argv[n++] = "-q";
    argv[n++] = "-f";
    argv[n++] = "1";
    argv[n++] = "-l";
    argv[n++] = "1";
    argv[n++] = "-tiff";
    if (ownerpw && *ownerpw) {
        argv[n++] = "-opw";
        argv[n++] = ownerpw;
    }
    if (userpw && *userpw) {
        argv[n++] = "-upw";
        argv[n++] = userpw;
    }
    argv[n++] = source;
    argv[n++] = prefix;
    argv[n] = NULL;
    pid = fork();
    if (pid < 0)
        return -1;
    if (pid == 0) {
        execvp(argv[0], (char *const *)argv);
        _exit(127);
    }
    if (waitpid(pid, &status, 0) < 0 || !WIFEXITED(status))
        return -1;
    return WEXITSTATUS(status);
}

static int copy_file(const char *from, const char *to)
{
    char buf[65536];
    size_t got;
    int ok = 1;
    FILE *in = fopen(from, "rb"), *out;
    if (!in)
        return 0;
    out = fopen(to, "wb");
    if (!out) {
        fclose(in);
        return 0;
    }
    while ((got = fread(buf, 1, sizeof buf, in)) > 0)
        if (fwrite(buf, 1, got, out) != got)
            ok = 0;
    fclose(in);
    if (fclose(out) != 0)
        ok = 0;
    if (!ok)
        remove(to);
    return ok;
}

/* The Windows paths the callers build: a backslash separates folders as it does there. */
static char *unix_path(const char *windows_path)
{
    char *p, *copy = strdup(windows_path ? windows_path : "");
    for (p = copy; *p; p++)
        if (*p == '\\')
            *p = '/';
    return copy;
}

/* Returns 1 when Dest was written, 0 when page 1 holds no image, -1 on failure. */
int PDFExtractToTIFF(const char *windows_source, const char *windows_dest, int m_bIsSinglePage,
                     const char *ownerpassword, const char *userpassword)
{
    char *source = unix_path(windows_source), *dest = unix_path(windows_dest);
    char dir[] = "/tmp/pdf2tifXXXXXX";
    char prefix[64], path[512], first[256] = "";
    struct dirent *e;
    DIR *d;
    int result = -1;
    (void)m_bIsSinglePage;
    if (!mkdtemp(dir)) {
        free(source);
        free(dest);
        return -1;
    }
    snprintf(prefix, sizeof prefix, "%s/img", dir);
    if (run_pdfimages(source, prefix, ownerpassword, userpassword) == 0)
        result = 0;
    d = opendir(dir);
    while (d && (e = readdir(d)) != NULL) {
        if (e->d_name[0] == '.')
            continue;
        if (!*first || strcmp(e->d_name, first) < 0)
            snprintf(first, sizeof first, "%s", e->d_name);
    }
    if (result == 0 && *first) {
        snprintf(path, sizeof path, "%s/%s", dir, first);
        result = copy_file(path, dest) ? 1 : -1;
    }
    if (d) {
        rewinddir(d);
        while ((e = readdir(d)) != NULL) {
            if (e->d_name[0] == '.')
                continue;
            snprintf(path, sizeof path, "%s/%s", dir, e->d_name);
            remove(path);
        }
        closedir(d);
    }
    rmdir(dir);
    free(source);
    free(dest);
    return result;
}
