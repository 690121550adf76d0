/* Stand-in for the Service Control Manager calls of Windows' advapi32.dll and for GetLastError of
 * KERNEL32, as ClsServiceCheck declares them. Built into libadvapi32.so beside AdvancedSVCCtrl.exe,
 * with libKERNEL32.so a link to it. It works on the service table that ServiceProcess/ shares:
 * SCM_ROOT (else scm in the temp folder), a folder a machine in lower case, a file a service with
 * the lines state, display name, binary path and account. Handles are small integers. */
#include <ctype.h>
#include <dirent.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_SERVICE_DOES_NOT_EXIST 1060
#define ERROR_SERVICE_EXISTS 1073
#define RPC_S_SERVER_UNAVAILABLE 1722
#define SERVICE_STOPPED 1
#define MAX_HANDLES 64

static int last_error;
/* A manager handle holds its machine's folder, a service handle also the service's file. */
static struct { int used; char folder[PATH_MAX]; char file[PATH_MAX]; } handles[MAX_HANDLES];

int GetLastError(void) { return last_error; }

static int fail(int error) { last_error = error; return 0; }

static int new_handle(const char *folder, const char *file)
{
    for (int i = 1; i < MAX_HANDLES; i++)
        if (!handles[i].used) {
            handles[i].used = 1;
            snprintf(handles[i].folder, PATH_MAX, "%s", folder);
            snprintf(handles[i].file, PATH_MAX, "%s", file ? file : "");
            return i;
        }
    return fail(ERROR_INVALID_HANDLE);
}

static int valid(int h) { return h > 0 && h < MAX_HANDLES && handles[h].used; }

/* Fills path with the service's file when one matches the name without regard to case. */
static int find_service(const char *folder, const char *name, char *path)
{
    DIR *dir = opendir(folder);
    struct dirent *entry;
    int found = 0;
    if (!dir) return 0;
    while (!found && (entry = readdir(dir)))
        if (strcasecmp(entry->d_name, name) == 0) {
            snprintf(path, PATH_MAX, "%s/%s", folder, entry->d_name);
            found = 1;
        }
    closedir(dir);
    return found;
}

int OpenSCManager(const char *machine, const char *database, int access)
{
    char host[256] = "", folder[PATH_MAX];
    const char *root = getenv("SCM_ROOT"), *tmp = getenv("TMPDIR");
    struct stat st;
    int remote;
    (void)database; (void)access;
    if (geteuid() != 0) return fail(ERROR_ACCESS_DENIED);
    gethostname(host, sizeof host - 1);
    /* Another machine is reachable when its folder exists. */
    remote = machine && *machine && strcmp(machine, ".") && strcasecmp(machine, host);
    if (remote) snprintf(host, sizeof host, "%s", machine);
    for (char *c = host; *c; c++) *c = tolower((unsigned char)*c);
    if (root && *root) snprintf(folder, PATH_MAX, "%s", root);
    else snprintf(folder, PATH_MAX, "%s/scm", tmp && *tmp ? tmp : "/tmp");
    mkdir(folder, 0777);
    snprintf(folder + strlen(folder), PATH_MAX - strlen(folder), "/%s", host);
    if (remote && stat(folder, &st) != 0) return fail(RPC_S_SERVER_UNAVAILABLE);
    mkdir(folder, 0777);
    return new_handle(folder, NULL);
}

int CreateService(int scm, const char *name, const char *display, int access, int type, int start,
                  int error, const char *path, const char *group, int tag, const char *depends,
                  const char *user, const char *password)
{
    char file[PATH_MAX];
    FILE *out;
    (void)access; (void)type; (void)start; (void)error; (void)group; (void)tag; (void)depends; (void)password;
    if (!valid(scm)) return fail(ERROR_INVALID_HANDLE);
    if (find_service(handles[scm].folder, name, file)) return fail(ERROR_SERVICE_EXISTS);
    snprintf(file, PATH_MAX, "%s/%s", handles[scm].folder, name);
    if (!(out = fopen(file, "w"))) return fail(ERROR_ACCESS_DENIED);
    fprintf(out, "%d\n%s\n%s\n%s\n", SERVICE_STOPPED, display ? display : name, path ? path : "",
            user && *user ? user : "LocalSystem");
    fclose(out);
    return new_handle(handles[scm].folder, file);
}

int OpenService(int scm, const char *name, int access)
{
    char file[PATH_MAX];
    (void)access;
    if (!valid(scm)) return fail(ERROR_INVALID_HANDLE);
    if (!find_service(handles[scm].folder, name, file)) return fail(ERROR_SERVICE_DOES_NOT_EXIST);
    return new_handle(handles[scm].folder, file);
}

int DeleteService(int service)
{
    if (!valid(service) || !*handles[service].file) return fail(ERROR_INVALID_HANDLE);
    if (unlink(handles[service].file) != 0) return fail(ERROR_SERVICE_DOES_NOT_EXIST);
    return 1;
}

int CloseServiceHandle(int handle)
{
    if (!valid(handle)) return fail(ERROR_INVALID_HANDLE);
    handles[handle].used = 0;
    return 1;
}
