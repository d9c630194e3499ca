/*
 * Stand-in for the CRM's gm6s32.dll (a Windows DLL of the CRM, not to be had here): the entry
 * points the program calls, with string arguments passed as char*. It answers as a CRM whose data
 * folders are the ones it is given: loading succeeds while the system, data and common folders
 * exist. Table writes are accepted and not kept. Built by gcc into libgm6s32.so beside DNC.exe.
 */
#include <stdint.h>
#include <string.h>
#include <sys/stat.h>

typedef struct {
    char Licensee[60];
    char LicNo[20];
    char SiteName[20];
    int32_t LicUsers, SQLUsers, GSSites, IsDemo, IsServerLic, IsRemoteLic, ISUSALic;
    int32_t iReserved1, iReserved2, iReserved3;
    char sReserved[100];
} GMLicInfo;

static int is_dir(const char *path)
{
    struct stat st;
    return path && *path && stat(path, &st) == 0 && S_ISDIR(st.st_mode);
}

int32_t GMW_SetSQLUserPass(const char *user, const char *password) { return 1; }

int32_t GMW_LoadBDE(const char *sysDir, const char *goldDir, const char *commonDir, const char *user, const char *password)
{
    return is_dir(sysDir) && is_dir(goldDir) && is_dir(commonDir) ? 1 : 0;
}

int32_t GMW_UnloadBDE(void) { return 1; }

int32_t GMW_DB_Open(const char *table) { return 1; }
int32_t GMW_DB_Append(int32_t area, const char *recId) { return 1; }
int32_t GMW_DB_Goto(int32_t area, const char *recNo) { return 1; }
int32_t GMW_DB_Replace(int32_t area, const char *field, const char *data, int32_t addTo) { return 1; }
int32_t GMW_DB_Close(int32_t area) { return 1; }

/* One licensed user of a licensee named after this stand-in. */
int32_t GMW_GetLicenseInfo(GMLicInfo *info)
{
    memset(info, 0, sizeof *info);
    strncpy(info->Licensee, "CRM stand-in", sizeof info->Licensee - 1);
    strncpy(info->LicNo, "0", sizeof info->LicNo - 1);
    strncpy(info->SiteName, "Local", sizeof info->SiteName - 1);
    info->LicUsers = 1;
    return 1;
}
