/* Shared by the rdll and ADDLL stand-ins: whether a backup given as a path (joined with '\', a drive letter
 * first, or this system's) can be read through, a file or a folder and the files in it. */
#include <dirent.h>
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>

static int readable(const char *path)
{
    struct stat st;
    char buf[65536], child[4096];
    if (stat(path, &st) != 0) return 0;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(path);
        struct dirent *e;
        int ok = d != NULL;
        while (ok && (e = readdir(d)) != NULL) {
            if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
            snprintf(child, sizeof child, "%s/%s", path, e->d_name);
            ok = readable(child);
        }
        if (d) closedir(d);
        return ok;
    }
    FILE *f = fopen(path, "rb");
    if (!f) return 0;
    while (fread(buf, 1, sizeof buf, f) == sizeof buf) ;
    int ok = !ferror(f);
    fclose(f);
    return ok;
}

static int backup_readable(const char *backup)
{
    char path[4096];
    size_t i;
    if (!backup || !*backup) return 0;
    if (backup[1] == ':') backup += 2;
    snprintf(path, sizeof path, "%s", backup);
    for (i = 0; path[i]; i++)
        if (path[i] == '\\') path[i] = '/';
    return readable(path);
}
