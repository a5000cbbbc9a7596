/* Stand-in for the phone's aygshell.dll, which Mono loads as libaygshell.so. It holds only
 * SHSetAsWatermark, which WaPaC imports by ordinal: the build renames it to the symbol "#169".
 * It records the picture, which Mono hands over as UTF-8, as the Today background in
 * $HOME/.phone_today, beside the stand-in's notification database. */
#include <stdio.h>
#include <stdlib.h>

int SHSetAsWatermark(void *hWnd, const char *lpszFile, int iWhich, unsigned *pdwAlpha)
{
    char path[4096];
    FILE *f;
    snprintf(path, sizeof path, "%s/.phone_today", getenv("HOME"));
    if (!(f = fopen(path, "w")))
        return 0;
    fprintf(f, "%s\n", lpszFile);
    fclose(f);
    return 1;
}
