/* Stand-in for the Windows DLL Kernel32, built into libKernel32.so so that the Declare
   statements of Main.vb find it under Mono. It holds only the two functions that the program
   calls: GetPrivateProfileStringA and GetPrivateProfileIntA, which read an INI file whose path
   is given the Windows way, with backslashes as separators. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *text)
{
    char *end;

    while (isspace((unsigned char)*text))
        text++;
    end = text + strlen(text);
    while (end > text && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return text;
}

/* Puts the value of key in [section] of file into value; returns 1 when the key was found.
   Section and key names are compared without regard to case, as Windows does. */
static int find_value(const char *section, const char *key, const char *file, char *value, size_t size)
{
    char path[4096], line[4096], *name, *mark;
    int in_section = 0, found = 0;
    FILE *stream;

    snprintf(path, sizeof path, "%s", file);
    for (mark = path; *mark; mark++)
        if (*mark == '\\')
            *mark = '/';
    stream = fopen(path, "r");
    if (stream == NULL)
        return 0;
    while (!found && fgets(line, sizeof line, stream)) {
        name = trim(line);
        if (*name == '[') {
            name++;
            if ((mark = strchr(name, ']')) != NULL)
                *mark = '\0';
            in_section = strcasecmp(trim(name), section) == 0;
        } else if (in_section && (mark = strchr(name, '=')) != NULL) {
            *mark = '\0';
            if (strcasecmp(trim(name), key) == 0) {
                snprintf(value, size, "%s", trim(mark + 1));
                found = 1;
            }
        }
    }
    fclose(stream);
    return found;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *default_value,
                             char *buffer, int size, const char *file)
{
    char value[4096];
    const char *text = default_value != NULL ? default_value : "";
    int length;

    if (size <= 0)
        return 0;
    if (find_value(section, key, file, value, sizeof value))
        text = value;
    length = (int)strlen(text);
    if (length > size - 1)
        length = size - 1;
    memcpy(buffer, text, length);
    buffer[length] = '\0';
    return length;
}

int GetPrivateProfileIntA(const char *section, const char *key, int default_value, const char *file)
{
    char value[4096];

    if (find_value(section, key, file, value, sizeof value))
        return (int)strtol(value, NULL, 10);
    return default_value;
}
