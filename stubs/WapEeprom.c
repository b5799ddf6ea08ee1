/* Stand-in for WapEeprom.dll, the handheld's info EEPROM ("Field=Value" lines). The info text is
 * the content of the file that the environment variable PRIRETRA_EEPROM_FILE names, read at each
 * call. EepromReadInfo copies at most size bytes of it into buffer and returns its whole length;
 * a null buffer only asks for the length. Without the variable or the file it returns -1. */
#include <stdio.h>
#include <stdlib.h>

int EepromReadInfo(char *buffer, int size)
{
    const char *name = getenv("PRIRETRA_EEPROM_FILE");
    FILE *f = name ? fopen(name, "rb") : NULL;
    if (!f)
        return -1;
    int length = 0, c;
    while ((c = fgetc(f)) != EOF) {
        if (buffer && length < size)
            buffer[length] = (char)c;
        length++;
    }
    fclose(f);
    return length;
}
