/* Stand-in for the three kernel32.dll functions that BrivaVio declares, which can't be had off
 * Windows: the console calls map onto the Mono runtime's own standard streams, and
 * GetPrivateProfileStringA reads a real INI file. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

int AllocConsole(void)
{
    return 1;
}

typedef void *(*MonoFunction)();

static void *mono(const char *name)
{
    return dlsym(RTLD_DEFAULT, name);
}

/* STD_INPUT_HANDLE (-10), STD_OUTPUT_HANDLE (-11) and STD_ERROR_HANDLE (-12) give the handle
 * that the Mono runtime keeps for that standard stream, so its FileStream accepts it; the
 * runtime registers the stream when its MonoIO.ConsoleInput, ConsoleOutput or ConsoleError
 * property is read. Anything else gives INVALID_HANDLE_VALUE. */
intptr_t GetStdHandle(int nStdHandle)
{
    static const char *properties[] = { "ConsoleError", "ConsoleOutput", "ConsoleInput" };
    void *monoIO, *property, *handle;

    if (nStdHandle < -12 || nStdHandle > -10 || mono("mono_get_corlib") == NULL)
        return -1;
    monoIO = ((MonoFunction)mono("mono_class_from_name"))(((MonoFunction)mono("mono_get_corlib"))(), "System.IO", "MonoIO");
    property = ((MonoFunction)mono("mono_class_get_property_from_name"))(monoIO, properties[nStdHandle + 12]);
    handle = ((MonoFunction)mono("mono_runtime_invoke"))(((MonoFunction)mono("mono_property_get_get_method"))(property), NULL, NULL, NULL);
    return *(intptr_t *)((MonoFunction)mono("mono_object_unbox"))(handle);
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Copies the value of lpKeyName in section lpAppName of lpFileName, or lpDefault when the file,
 * section or key is missing, into lpReturnedString (nSize characters with the terminator) and
 * returns the number of characters copied. Section and key names match without regard to case. */
int GetPrivateProfileStringA(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                             char *lpReturnedString, int nSize, const char *lpFileName)
{
    char line[4096];
    const char *value = lpDefault ? lpDefault : "";
    int inSection = 0;
    size_t length;
    FILE *file;

    if (nSize <= 0)
        return 0;

    file = fopen(lpFileName, "r");
    if (file != NULL) {
        while (fgets(line, sizeof line, file) != NULL) {
            char *text = trim(line);
            char *equals;
            if (*text == '[') {
                char *close = strchr(text, ']');
                if (close != NULL)
                    *close = '\0';
                inSection = strcasecmp(trim(text + 1), lpAppName) == 0;
            } else if (inSection && *text != ';' && (equals = strchr(text, '=')) != NULL) {
                *equals = '\0';
                if (strcasecmp(trim(text), lpKeyName) == 0) {
                    value = trim(equals + 1);
                    break;
                }
            }
        }
    }

    length = strlen(value);
    if (length > (size_t)nSize - 1)
        length = (size_t)nSize - 1;
    memmove(lpReturnedString, value, length);
    lpReturnedString[length] = '\0';
    if (file != NULL)
        fclose(file);
    return (int)length;
}
