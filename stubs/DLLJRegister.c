/* Stand-in for DLLJRegister.dll, the licence DLL behind RegisterInfo (src/RegisterInfo.vb).
 * It always refuses: the expiry date it gives has long passed, HaveProductNo answers "no product
 * number", and the volume serial numbers come from the root file system, the first one below
 * 1000000 so that the disk serial text starts with "0". */
#include <sys/statvfs.h>

static unsigned long fsid(void)
{
    struct statvfs st;
    return statvfs("/", &st) == 0 ? st.f_fsid : 0;
}

int VolumeSerialNumber1(void) { return (int)(fsid() % 1000000); }

int VolumeSerialNumber2(void) { return (int)(fsid() / 1000000 % 100000000); }

int HaveProductNo(const char *pdno, const char *path, const char *c, const char *b, const char *a)
{
    (void)pdno; (void)path; (void)c; (void)b; (void)a;
    return -1;
}

/* yyyymmdd of the day the licence ran out: 1970-01-01. */
int GetExpireDate(const char *c, const char *b, const char *a, const char *type, const char *net,
                  const char *com, const char *filePath, const char *pdno)
{
    (void)c; (void)b; (void)a; (void)type; (void)net; (void)com; (void)filePath; (void)pdno;
    return 19700101;
}
