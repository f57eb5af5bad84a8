/*
 * Stand-in for Windows' kernel32: the two INI profile calls that src/mdApi.vb declares, reading and
 * writing real INI files. Sections and keys match without regard to case, values are trimmed, and
 * the default is returned when the file, the section or the key is missing. Built into
 * libkernel32.so by stubs/Outlook/Outlook.vbproj.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAX_LINE 4096

static char *trim(char *text)
{
    char *end;

    while (isspace((unsigned char)*text)) text++;
    end = text + strlen(text);
    while (end > text && isspace((unsigned char)end[-1])) *--end = 0;
    return text;
}

/* Returns 1 when the line opens a section, and then whether it is the wanted one in *matches. */
static int section_line(char *line, const char *section, int *matches)
{
    char *text = trim(line), *end;

    if (*text != '[' || (end = strchr(text, ']')) == NULL) return 0;
    *end = 0;
    *matches = strcasecmp(trim(text + 1), section) == 0;
    return 1;
}

/* Returns the value when the line holds the wanted key, else NULL. */
static char *key_value(char *line, const char *key)
{
    char *equal = strchr(line, '=');

    if (*trim(line) == ';' || equal == NULL) return NULL;
    *equal = 0;
    if (strcasecmp(trim(line), key) != 0) return NULL;
    return trim(equal + 1);
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *defaultValue,
                             char *buffer, int size, const char *fileName)
{
    char line[MAX_LINE], found[MAX_LINE];
    const char *value = defaultValue ? defaultValue : "";
    char *text;
    int inSection = 0, length;
    FILE *file = fopen(fileName, "r");

    if (file != NULL && section != NULL && key != NULL) {
        while (fgets(line, sizeof line, file) != NULL) {
            if (section_line(line, section, &inSection)) continue;
            if (inSection && (text = key_value(line, key)) != NULL) {
                strcpy(found, text);
                value = found;
                break;
            }
        }
    }
    if (file != NULL) fclose(file);
    if (buffer == NULL || size <= 0) return 0;

    length = (int)strlen(value);
    if (length > size - 1) length = size - 1;
    memcpy(buffer, value, length);
    buffer[length] = 0;
    return length;
}

/* Sets key=value in the section (a NULL value removes the key), adding what is missing. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *fileName)
{
    char line[MAX_LINE], copy[MAX_LINE];
    char *content = NULL;
    size_t used = 0;
    int inSection = 0, sawSection = 0, done = 0;
    FILE *file = fopen(fileName, "r"), *out;
    FILE *memory = open_memstream(&content, &used);

    if (section == NULL || key == NULL || memory == NULL) return 0;
    while (file != NULL && fgets(line, sizeof line, file) != NULL) {
        strcpy(copy, line);
        if (section_line(copy, section, &inSection)) {
            if (!inSection && sawSection && !done && value != NULL) {
                fprintf(memory, "%s=%s\n", key, value);
                done = 1;
            }
            sawSection |= inSection;
        } else if (inSection && !done && key_value(copy, key) != NULL) {
            if (value != NULL) fprintf(memory, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        fputs(line, memory);
    }
    if (file != NULL) fclose(file);
    if (!done && value != NULL) {
        if (!sawSection) fprintf(memory, "[%s]\n", section);
        fprintf(memory, "%s=%s\n", key, value);
    }
    fclose(memory);

    out = fopen(fileName, "w");
    if (out != NULL) {
        fwrite(content, 1, used, out);
        fclose(out);
    }
    free(content);
    return out != NULL;
}
