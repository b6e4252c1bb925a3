/*
 * Stand-in for the CU program CU3913j.exe that ClassCommManager starts when a 391x unit appears.
 * It appends the command line it was started with as one line to CU3913j.args beside itself,
 * then keeps running until it is ended.
 */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

int main(int argc, char **argv)
{
    char path[4096];
    const char *slash = strrchr(argv[0], '/');
    int dir = slash ? (int)(slash - argv[0] + 1) : 0;
    snprintf(path, sizeof path, "%.*sCU3913j.args", dir, argv[0]);
    FILE *f = fopen(path, "a");
    if (f != NULL) {
        for (int i = 1; i < argc; i++)
            fprintf(f, i > 1 ? " %s" : "%s", argv[i]);
        fputc('\n', f);
        fclose(f);
    }
    for (;;)
        pause();
}
