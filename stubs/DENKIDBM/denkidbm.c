/* Stand-in for DENKIDBM.DLL, the parts product's Windows settings library, which cannot be had
 * here. It exports the five entry points the library declares, under their ordinal names, and
 * reads a plain ini file named by the environment variable DENKIDBM_SETTINGS:
 *   [ACAD-Parts]  ConnectionString=...      (one section per product name)
 *   [Database]    Provider=...  DataFolder=...
 * With no variable or no file every call fails. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Copies the value of key in [section] into out; 0 when it is missing or does not fit in size.
 * A NULL key only asks whether the section exists. */
static int read_setting(const char *section, const char *key, char *out, int size)
{
    const char *path = getenv("DENKIDBM_SETTINGS");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[2048];
    int in_section = 0, found = 0;
    if (!file)
        return 0;
    while (!found && fgets(line, sizeof line, file)) {
        char *eq;
        line[strcspn(line, "\r\n")] = '\0';
        if (line[0] == '[') {
            char *end = strchr(line, ']');
            if (end)
                *end = '\0';
            in_section = strcmp(line + 1, section) == 0;
            found = in_section && !key;
        } else if (in_section && key && (eq = strchr(line, '=')) != NULL) {
            *eq = '\0';
            if (strcmp(line, key) == 0) {
                if ((int)strlen(eq + 1) >= size)
                    break;
                strcpy(out, eq + 1);
                found = 1;
            }
        }
    }
    fclose(file);
    return found;
}

void *open_settings(const char *product) __asm__("\"#1000\"");
void *open_settings(const char *product)
{
    return product && read_setting(product, NULL, NULL, 0) ? strdup(product) : NULL;
}

int close_settings(void *handle) __asm__("\"#1001\"");
int close_settings(void *handle)
{
    free(handle);
    return handle != NULL;
}

int connection_string(void *handle, char *out, int size) __asm__("\"#1008\"");
int connection_string(void *handle, char *out, int size)
{
    return handle && read_setting((const char *)handle, "ConnectionString", out, size);
}

int default_mdb_file_path(const char *subdir, const char *file, char *out, int size) __asm__("\"#1012\"");
int default_mdb_file_path(const char *subdir, const char *file, char *out, int size)
{
    char folder[1024];
    if (!read_setting("Database", "DataFolder", folder, sizeof folder))
        return 0;
    if (snprintf(NULL, 0, "%s/%s/%s", folder, subdir, file) >= size)
        return 0;
    snprintf(out, size, "%s/%s/%s", folder, subdir, file);
    return 1;
}

int provider_name(char *out, int size) __asm__("\"#1029\"");
int provider_name(char *out, int size)
{
    return read_setting("Database", "Provider", out, size);
}
