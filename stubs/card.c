/*
 * Stand-in for the operating system's table of drives, for DScovery under Mono on Linux, where
 * DriveInfo never reports a drive as removable. It is a Mono profiler module
 * (mono --profile=dscard, found as libmono-profiler-dscard.so on LD_LIBRARY_PATH) that replaces
 * the two internal calls behind DriveInfo.GetDrives and DriveInfo.DriveType: "/" is a fixed
 * drive, and each card root named in the environment variable DSCOVERY_CARDS (separated by ':',
 * each of the form "/e/", three characters like "E:\") is a removable drive.
 */
#include <stdlib.h>
#include <string.h>
#include <mono/metadata/appdomain.h>
#include <mono/metadata/loader.h>
#include <mono/metadata/object.h>
#include <mono/metadata/profiler.h>

#define DRIVE_REMOVABLE 2
#define DRIVE_FIXED 3

static MonoArray *get_logical_drives(void)
{
    MonoDomain *domain = mono_domain_get();
    char *cards = strdup(getenv("DSCOVERY_CARDS") ? getenv("DSCOVERY_CARDS") : "");
    char *root, *rest = cards;
    int count = 1;
    MonoArray *drives;
    for (root = cards; *root; root++)
        count += *root == ':';
    drives = mono_array_new(domain, mono_get_string_class(), *cards ? count + 1 : 1);
    mono_array_setref(drives, 0, mono_string_new(domain, "/"));
    count = 1;
    while (*cards && (root = strsep(&rest, ":")))
        mono_array_setref(drives, count++, mono_string_new(domain, root));
    free(cards);
    return drives;
}

static unsigned int get_drive_type(const mono_unichar2 *path, int length)
{
    const char *cards = getenv("DSCOVERY_CARDS");
    const char *root = cards;
    int i;
    while (root && *root) {
        size_t n = strcspn(root, ":");
        for (i = 0; i < length && (size_t)i < n && path[i] == (unsigned char)root[i]; i++)
            ;
        if ((size_t)length == n && i == length)
            return DRIVE_REMOVABLE;
        root += n + (root[n] == ':');
    }
    return DRIVE_FIXED;
}

static void runtime_initialized(MonoProfiler *prof)
{
    mono_add_internal_call("System.Environment::GetLogicalDrivesInternal", get_logical_drives);
    mono_add_internal_call("System.IO.DriveInfo::GetDriveTypeInternal", get_drive_type);
}

void mono_profiler_init_dscard(const char *desc)
{
    mono_profiler_set_runtime_initialized_callback(mono_profiler_create(NULL), runtime_initialized);
}
