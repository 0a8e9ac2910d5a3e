/* Stand-in for kernel32.dll's GetPrivateProfileString, the one kernel32 call the programs make
   (util.ReadINI). Mono maps kernel32.dll to the running process, so this library is loaded with
   LD_PRELOAD. It reads a Windows INI file as Windows does: the path as the code builds it, with
   backslashes and without regard to case; section and key without regard to case; the default
   when the file, section or key is missing. Build: gcc -shared -fPIC -o libkernel32.so kernel32.c */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

/* Finds each part of the path in its folder without regard to case. */
static int resolve(const char *winpath, char *out, size_t size) {
    char path[4096], *part, *save;
    snprintf(path, sizeof path, "%s", winpath);
    for (char *p = path; *p; p++) if (*p == '\\') *p = '/';
    snprintf(out, size, "%s", path[0] == '/' ? "" : ".");
    for (part = strtok_r(path, "/", &save); part; part = strtok_r(NULL, "/", &save)) {
        DIR *dir = opendir(out[0] ? out : "/");
        struct dirent *entry;
        const char *found = NULL;
        if (!dir) return 0;
        while ((entry = readdir(dir)))
            if (strcasecmp(entry->d_name, part) == 0) { found = entry->d_name; break; }
        if (found) { size_t n = strlen(out); snprintf(out + n, size - n, "/%s", found); }
        closedir(dir);
        if (!found) return 0;
    }
    return 1;
}

static char *trim(char *s) {
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

static int copy(char *dest, int size, const char *value) {
    if (size <= 0) return 0;
    snprintf(dest, size, "%s", value ? value : "");
    return (int)strlen(dest);
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *dest, int size, const char *file) {
    char path[4096], line[4096], *s, *eq;
    int inSection = 0;
    FILE *f;
    if (!resolve(file, path, sizeof path) || !(f = fopen(path, "r"))) return copy(dest, size, def);
    while (fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close) *close = 0;
            inSection = strcasecmp(trim(s + 1), section) == 0;
        } else if (inSection && *s != ';' && (eq = strchr(s, '='))) {
            *eq = 0;
            if (strcasecmp(trim(s), key) == 0) {
                char *value = trim(eq + 1);
                size_t n = strlen(value);
                if (n >= 2 && (value[0] == '"' || value[0] == '\'') && value[n - 1] == value[0]) {
                    value[n - 1] = 0;
                    value++;
                }
                fclose(f);
                return copy(dest, size, value);
            }
        }
    }
    fclose(f);
    return copy(dest, size, def);
}
