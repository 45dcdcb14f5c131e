/* Stand-in for the Windows DLL setupapi.dll, built into libsetupapi.so: the SetupDi calls that
   Refresh.modRefresh makes, on a list of devices kept in the text file that SETUPAPI_DEVICES names,
   a line each: class GUID, enabled or disabled, a name. No file means one network adapter,
   enabled. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_DEVICES 64
#define DIF_PROPERTYCHANGE 18
#define DICS_ENABLE 1
#define DICS_DISABLE 2
#define NET_CLASS "{4d36e972-e325-11ce-bfc1-08002be10318}"

typedef struct { unsigned int Data1; unsigned short Data2, Data3; unsigned char Data4[8]; } GUID;
typedef struct { int cbSize; GUID ClassGuid; int DevInst; void *Reserved; } SP_DEVINFO_DATA;
typedef struct { int cbSize; int InstallFunction; int StateChange; int Scope; int HwProfile; } SP_PROPCHANGE_PARAMS;

struct device { char guid[40]; int enabled; char name[128]; };

/* A device information set: the devices of one class, as lines of the file, and the state change
   that SetupDiSetClassInstallParams keeps for one of them. */
typedef struct {
    GUID cls;
    int count, line[MAX_DEVICES];
    int state_line, state_change;
} DEVINFO;

static int load(struct device *d)
{
    FILE *f = fopen(getenv("SETUPAPI_DEVICES"), "r");
    char state[16];
    int n = 0;
    if (!f) {
        strcpy(d[0].guid, NET_CLASS);
        d[0].enabled = 1;
        strcpy(d[0].name, "Network Adapter");
        return 1;
    }
    while (n < MAX_DEVICES && fscanf(f, "%39s %15s %127[^\n]", d[n].guid, state, d[n].name) == 3) {
        d[n].enabled = strcmp(state, "enabled") == 0;
        n++;
    }
    fclose(f);
    return n;
}

static int save(const struct device *d, int n)
{
    FILE *f = fopen(getenv("SETUPAPI_DEVICES"), "w");
    if (!f)
        return 0;
    for (int i = 0; i < n; i++)
        fprintf(f, "%s %s %s\n", d[i].guid, d[i].enabled ? "enabled" : "disabled", d[i].name);
    return fclose(f) == 0;
}

static int parse_guid(const char *s, GUID *g)
{
    unsigned char *b = g->Data4;
    return sscanf(s, "{%8x-%4hx-%4hx-%2hhx%2hhx-%2hhx%2hhx%2hhx%2hhx%2hhx%2hhx}", &g->Data1, &g->Data2,
                  &g->Data3, &b[0], &b[1], &b[2], &b[3], &b[4], &b[5], &b[6], &b[7]) == 11;
}

void *SetupDiGetClassDevs(const GUID *cls, void *enumerator, void *parent, int flags)
{
    struct device d[MAX_DEVICES];
    int n = load(d);
    DEVINFO *set = calloc(1, sizeof *set);
    GUID g;
    if (!set)
        return (void *)-1;
    set->cls = *cls;
    set->state_line = -1;
    for (int i = 0; i < n; i++)
        if (parse_guid(d[i].guid, &g) && memcmp(&g, cls, sizeof g) == 0)
            set->line[set->count++] = i;
    return set;
}

int SetupDiEnumDeviceInfo(DEVINFO *set, int index, SP_DEVINFO_DATA *data)
{
    if (data->cbSize != (int)sizeof *data || index < 0 || index >= set->count)
        return 0;
    data->ClassGuid = set->cls;
    data->DevInst = set->line[index];
    return 1;
}

int SetupDiSetClassInstallParams(DEVINFO *set, SP_DEVINFO_DATA *data, SP_PROPCHANGE_PARAMS *params, int size)
{
    if (size < (int)sizeof *params || params->InstallFunction != DIF_PROPERTYCHANGE)
        return 0;
    set->state_line = data->DevInst;
    set->state_change = params->StateChange;
    return 1;
}

int SetupDiCallClassInstaller(int function, DEVINFO *set, SP_DEVINFO_DATA *data)
{
    struct device d[MAX_DEVICES];
    int n = load(d);
    if (function != DIF_PROPERTYCHANGE || data->DevInst != set->state_line || data->DevInst >= n)
        return 0;
    if (set->state_change == DICS_ENABLE || set->state_change == DICS_DISABLE)
        d[data->DevInst].enabled = set->state_change == DICS_ENABLE;
    return save(d, n);
}

int SetupDiDestroyDeviceInfoList(DEVINFO *set)
{
    free(set);
    return 1;
}
