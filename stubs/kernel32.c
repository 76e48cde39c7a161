/* Stand-in for kernel32's WritePrivateProfileStringA, the one Windows DLL function that
   App.exe calls: writes key=value into [section] of an INI file, replacing that key's old
   value and keeping the file's other lines. Built by App.vbproj into libkernel32.so. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

long WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char path[4096], line[4096], *text = NULL;
    size_t size = 0, keylen = strlen(key);
    int in_section = 0, written = 0;
    FILE *in, *out;

    snprintf(path, sizeof path, "%s", file);
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';

    out = open_memstream(&text, &size);
    if (!out) return 0;
    if ((in = fopen(path, "r")) != NULL) {
        while (fgets(line, sizeof line, in)) {
            if (line[0] == '[') {
                if (in_section && !written) written = fprintf(out, "%s=%s\n", key, value);
                char *end = strchr(line, ']');
                in_section = end && (size_t)(end - line - 1) == strlen(section) && !strncmp(line + 1, section, end - line - 1);
            } else if (in_section && !strncmp(line, key, keylen) && line[keylen] == '=') {
                if (!written) written = fprintf(out, "%s=%s\n", key, value);
                continue;
            }
            fputs(line, out);
        }
        fclose(in);
    }
    if (!written) {
        if (!in_section) fprintf(out, "[%s]\n", section);
        fprintf(out, "%s=%s\n", key, value);
    }
    fclose(out);

    if ((out = fopen(path, "w")) == NULL) {
        free(text);
        return 0;
    }
    int ok = fwrite(text, 1, size, out) == size;
    ok &= fclose(out) == 0;
    free(text);
    return ok;
}
