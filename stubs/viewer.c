/*
 * Stand-in for the record viewer LR5000Viewer.exe that LR5000Viewer.Run starts. It records the
 * arguments it was given as one line in LR5000Viewer.args beside itself, and ends.
 */
#include <stdio.h>
#include <string.h>

int main(int argc, char **argv)
{
    char path[4096];
    const char *slash = strrchr(argv[0], '/');
    int dir = slash ? (int)(slash - argv[0] + 1) : 0;
    snprintf(path, sizeof path, "%.*sLR5000Viewer.args", dir, argv[0]);
    FILE *f = fopen(path, "w");
    if (f == NULL)
        return 1;
    for (int i = 1; i < argc; i++)
        fprintf(f, i > 1 ? " [%s]" : "[%s]", argv[i]);
    fputc('\n', f);
    fclose(f);
    return 0;
}
