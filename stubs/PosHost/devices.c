/* Stand-in for the POS devices' Windows libraries that the plug-in and PosCommons call through DllImport
   (mapped here by Payment.dll.config and PosCommons.dll.config): each call leaves a trace line in
   devices.log in the current folder and on stderr.
   pos_ad_dll.dll: OpenCashDrawerEx opens the cash drawer (1 = done).
   mwrf32.dll: the RF card reader; no reader is attached here, so rf_usbopen finds none (-1) and the rest fail. */
#include <stdio.h>
#include <time.h>

static void trace(const char *call)
{
    char stamp[32];
    time_t now = time(NULL);
    strftime(stamp, sizeof stamp, "%Y-%m-%d %H:%M:%S", localtime(&now));
    FILE *log = fopen("devices.log", "a");
    if (log) { fprintf(log, "%s %s\n", stamp, call); fclose(log); }
    fprintf(stderr, "[device] %s\n", call);
}

int OpenCashDrawerEx(void) { trace("OpenCashDrawerEx"); return 1; }

int rf_usbopen(void) { trace("rf_usbopen: no card reader"); return -1; }
int rf_usbclose(int icdev) { trace("rf_usbclose"); return 0; }
int rf_beep(int icdev, int msec) { trace("rf_beep"); return -1; }
int rf_card(int icdev, int mode, unsigned char *snr) { trace("rf_card"); return -1; }
int rf_authentication(int icdev, int mode, int secnr) { trace("rf_authentication"); return -1; }
int rf_read(int icdev, int adr, unsigned char *data) { trace("rf_read"); return -1; }
