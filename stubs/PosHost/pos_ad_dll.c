/* Stand-in for the cash drawer library pos_ad_dll.dll (Windows): OpenCashDrawerEx leaves a trace
   line in drawer.log in the current folder and on stderr, and reports success (1). */
#include <stdio.h>
#include <time.h>

int OpenCashDrawerEx(void)
{
    char stamp[32];
    time_t now = time(NULL);
    strftime(stamp, sizeof stamp, "%Y-%m-%d %H:%M:%S", localtime(&now));
    FILE *log = fopen("drawer.log", "a");
    if (log) { fprintf(log, "%s OpenCashDrawerEx\n", stamp); fclose(log); }
    fprintf(stderr, "[drawer] OpenCashDrawerEx\n");
    return 1;
}
