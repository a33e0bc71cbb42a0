/* Stand-in for the two Windows kernel32 INI functions that ModuloUtil declares
 * (GetPrivateProfileStringW and WritePrivateProfileStringA). Built into libkernel32.so,
 * which Mono loads for Lib "kernel32" through LD_LIBRARY_PATH. Mono hands every string of
 * these Declares over as UTF-8, the returned buffer included. Names of sections and keys
 * are matched without regard to case; values are trimmed. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

/* "[name]" gives name, anything else NULL. */
static char *section_of(char *line)
{
    char *s = trim(line), *close;
    if (*s != '[' || !(close = strchr(s, ']'))) return NULL;
    *close = '\0';
    return trim(s + 1);
}

/* "key=value" whose key is key gives the trimmed value, anything else NULL. */
static char *value_of(char *line, const char *key)
{
    char *eq = strchr(line, '=');
    if (!eq) return NULL;
    *eq = '\0';
    if (strcasecmp(trim(line), key) != 0) return NULL;
    return trim(eq + 1);
}

static int utf8_chars(const char *s)
{
    int n = 0;
    for (; *s; s++)
        if (((unsigned char)*s & 0xC0) != 0x80) n++;
    return n;
}

int GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char line[4096], copy[4096], *found = NULL, *name;
    const char *result;
    int inside = 0;
    size_t n;
    FILE *f = fopen(file, "r");

    if (f) {
        while (!found && fgets(line, sizeof line, f)) {
            strcpy(copy, line);
            if ((name = section_of(copy)))
                inside = strcasecmp(name, section) == 0;
            else if (inside)
                found = value_of(line, key);
        }
        fclose(f);
    }
    if (found) {
        result = found;
    } else {
        strcpy(copy, def ? def : "");
        result = trim(copy);
    }
    if (size <= 0) return 0;
    n = strlen(result);
    if (n > (size_t)size - 1) n = size - 1;
    while (n > 0 && ((unsigned char)result[n] & 0xC0) == 0x80) n--; /* no cut character */
    memcpy(buffer, result, n);
    buffer[n] = '\0';
    return utf8_chars(buffer);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char line[4096], copy[4096], *name, *text = NULL;
    int inside = 0, done = 0;
    size_t size = 0;
    FILE *out = open_memstream(&text, &size), *f = fopen(file, "r");

    if (f) {
        while (fgets(line, sizeof line, f)) {
            strcpy(copy, line);
            if ((name = section_of(copy))) {
                if (inside && !done) { /* the section ends without the key */
                    fprintf(out, "%s=%s\n", key, value);
                    done = 1;
                }
                inside = strcasecmp(name, section) == 0;
            } else if (inside && !done && value_of(copy, key)) {
                fprintf(out, "%s=%s\n", key, value);
                done = 1;
                continue;
            }
            fputs(line, out);
            if (line[strlen(line) - 1] != '\n') fputc('\n', out);
        }
        fclose(f);
    }
    if (!done) {
        if (!inside) fprintf(out, "[%s]\n", section);
        fprintf(out, "%s=%s\n", key, value);
    }
    fclose(out);
    f = fopen(file, "w");
    if (f) fputs(text, f);
    free(text);
    return f && fclose(f) == 0;
}
