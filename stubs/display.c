/*
 * Stand-in for the Windows display API (user32: EnumDisplayDevicesA, EnumDisplaySettingsA,
 * ChangeDisplaySettingsExA) and kernel32's Sleep, so that ALSMC and ALSMCSET run under Mono.
 * It is not a display driver: two adapters with fixed mode lists, each with a registry mode and a
 * current mode held in memory for the life of the process. Each applied change is printed on
 * standard error. Built as libuser32.so, with libUser32.so and libkernel32.so linked to it.
 */
#include <errno.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

/* Laid out as ScreenResoulutionAPI.DEVMODE and DISPLAY_DEVICE are declared in ALSMC.cs */
typedef struct {
    char dmDeviceName[32];
    short dmSpecVersion, dmDriverVersion, dmSize, dmDriverExtra;
    int dmFields;
    short dmOrientation, dmPaperSize, dmPaperLength, dmPaperWidth, dmScale, dmCopies,
          dmDefaultSource, dmPrintQuality, dmColor, dmDuplex, dmYResolution, dmTTOption, dmCollate;
    char dmFormName[32];
    short dmUnusedPadding;
    int dmBitsPerPel, dmPelsWidth, dmPelsHeight, dmDisplayFlags, dmDisplayFrequency;
} DEVMODE;

typedef struct {
    int cbSize;
    char DeviceName[32];
    char DeviceString[128];
    int StateFlags;
} DISPLAY_DEVICE;

typedef struct { int intWidth, intHeight, intBits, intFrequency; } MODE;

typedef struct {
    const char *strName, *strString;
    int intStateFlags, intModeCount, intRegistryMode, intCurrentMode;
    MODE uModes[4];
} ADAPTER;

static ADAPTER uAdapters[] = {
    { "\\\\.\\DISPLAY1", "Stand-in Display Adapter 1", 0x5, 4, 2, 2,
      { { 640, 480, 8, 60 }, { 800, 600, 16, 60 }, { 1024, 768, 32, 60 }, { 1280, 1024, 32, 75 } } },
    { "\\\\.\\DISPLAY2", "Stand-in Display Adapter 2", 0x1, 3, 2, 2,
      { { 800, 600, 32, 60 }, { 1280, 720, 32, 60 }, { 1920, 1080, 32, 60 } } },
};
#define ADAPTER_COUNT ((int)(sizeof(uAdapters) / sizeof(uAdapters[0])))

static ADAPTER *FindAdapter(const char *strName)
{
    int i;
    for (i = 0; strName != NULL && i < ADAPTER_COUNT; i++)
        if (strcmp(uAdapters[i].strName, strName) == 0) return &uAdapters[i];
    return NULL;
}

int EnumDisplayDevicesA(int intUnused, int iDevNum, DISPLAY_DEVICE *lpDevice, int dwFlags)
{
    if (lpDevice == NULL || lpDevice->cbSize != sizeof(DISPLAY_DEVICE)) return 0;
    if (iDevNum < 0 || iDevNum >= ADAPTER_COUNT) return 0;
    memset(lpDevice->DeviceName, 0, sizeof(lpDevice->DeviceName));
    memset(lpDevice->DeviceString, 0, sizeof(lpDevice->DeviceString));
    strcpy(lpDevice->DeviceName, uAdapters[iDevNum].strName);
    strcpy(lpDevice->DeviceString, uAdapters[iDevNum].strString);
    lpDevice->StateFlags = uAdapters[iDevNum].intStateFlags;
    return 1;
}

int EnumDisplaySettingsA(const char *lpszDeviceName, int iModeNum, DEVMODE *lpDevMode)
{
    ADAPTER *uAdapter = FindAdapter(lpszDeviceName);
    MODE *uMode;

    if (uAdapter == NULL || lpDevMode == NULL) return 0;
    if (iModeNum == -1) uMode = &uAdapter->uModes[uAdapter->intCurrentMode];
    else if (iModeNum == -2) uMode = &uAdapter->uModes[uAdapter->intRegistryMode];
    else if (iModeNum >= 0 && iModeNum < uAdapter->intModeCount) uMode = &uAdapter->uModes[iModeNum];
    else return 0;

    memset(lpDevMode, 0, sizeof(DEVMODE));
    lpDevMode->dmSize = sizeof(DEVMODE);
    lpDevMode->dmFields = 0x7C0000;
    lpDevMode->dmBitsPerPel = uMode->intBits;
    lpDevMode->dmPelsWidth = uMode->intWidth;
    lpDevMode->dmPelsHeight = uMode->intHeight;
    lpDevMode->dmDisplayFrequency = uMode->intFrequency;
    return 1;
}

int ChangeDisplaySettingsExA(const char *lpszDeviceName, DEVMODE *lpDevMode, short hWnd, int dwflags, int lParam)
{
    ADAPTER *uAdapter = FindAdapter(lpszDeviceName);
    int i;

    if (uAdapter == NULL || lpDevMode == NULL) return -5;          /* DISP_CHANGE_BADPARAM */
    for (i = 0; i < uAdapter->intModeCount; i++) {
        MODE *uMode = &uAdapter->uModes[i];
        if (uMode->intWidth == lpDevMode->dmPelsWidth && uMode->intHeight == lpDevMode->dmPelsHeight &&
            uMode->intBits == lpDevMode->dmBitsPerPel && uMode->intFrequency == lpDevMode->dmDisplayFrequency) {
            uAdapter->intCurrentMode = i;
            fprintf(stderr, "display: %s %dx%d %dbit %dHz flags=0x%x\n", uAdapter->strName,
                    uMode->intWidth, uMode->intHeight, uMode->intBits, uMode->intFrequency, dwflags);
            return 0;                                                 /* DISP_CHANGE_SUCCESSFUL */
        }
    }
    return -2;                                                        /* DISP_CHANGE_BADMODE */
}

void Sleep(int dwMilliseconds)
{
    struct timespec uTime = { dwMilliseconds / 1000, (dwMilliseconds % 1000) * 1000000L };
    /* Mono's signals cut a sleep short: sleep on for what is left */
    while (nanosleep(&uTime, &uTime) != 0 && errno == EINTR)
        ;
}
