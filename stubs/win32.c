/*
 * Stand-in for the Windows DLLs that the Lib part calls: user32.dll (PeekMessageA,
 * TranslateMessage, DispatchMessageA, IsIconic, ShowWindowAsync, SetForegroundWindow),
 * shell32.dll (ShellExecuteA) and hhctrl.ocx (HtmlHelpA). BrilavelLR5000Lib.dll.config maps
 * those DLL names to this library under Mono. A library has no message queue or windows here.
 */
#include <stdio.h>
#include <sys/stat.h>

/* No message is ever pending. */
int PeekMessageA(void *msg, int hwnd, int min, int max, int remove) { return 0; }
int TranslateMessage(void *msg) { return 0; }
int DispatchMessageA(void *msg) { return 0; }

/* No window is minimized; bringing one forward succeeds. */
int IsIconic(void *hwnd) { return 0; }
int ShowWindowAsync(void *hwnd, int cmd) { return 1; }
int SetForegroundWindow(void *hwnd) { return 1; }

/* SE_ERR_FNF (2) for a file that does not exist; otherwise one line naming the operation,
   the file and the parameters on standard error, and a value above 32. */
int ShellExecuteA(int hwnd, const char *op, const char *file, const char *params,
                  const char *dir, int show)
{
    struct stat st;
    if (file == NULL || stat(file, &st) != 0)
        return 2;
    fprintf(stderr, "ShellExecute %s \"%s\" %s\n", op ? op : "", file, params ? params : "");
    fflush(stderr);
    return 42;
}

/* Shows a topic: one line "<help file>::/<topic>" on standard error. */
int HtmlHelpA(int hwnd, const char *file, int command, const char *topic)
{
    fprintf(stderr, "%s::/%s\n", file ? file : "", topic ? topic : "");
    fflush(stderr);
    return 0;
}
