/* Stand-in for Windows' ntdll.dll, for running Easy Screen Recorder under Mono on Linux.
 * NtSuspendProcess / NtResumeProcess stop and continue processes with SIGSTOP / SIGCONT. Mono's
 * Process.Handle is an opaque pointer that maps to no pid, so both act on all descendant
 * processes of the calling program (the capture processes and their children), not on the one
 * handle they are given.
 * Built beside the exe as ntdll.dll: gcc -shared -fPIC -o ntdll.dll ntdll.c */
#include <dirent.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

static int parent_of(int pid)
{
    char path[64];
    snprintf(path, sizeof path, "/proc/%d/stat", pid);
    FILE *f = fopen(path, "r");
    if (!f)
        return -1;
    int ppid = -1;
    /* The name in brackets may hold spaces, so the fields are read after its closing bracket. */
    char line[1024];
    if (fgets(line, sizeof line, f)) {
        char *end = strrchr(line, ')');
        if (end)
            sscanf(end + 1, " %*c %d", &ppid);
    }
    fclose(f);
    return ppid;
}

static void signal_descendants(int root, int sig)
{
    DIR *proc = opendir("/proc");
    if (!proc)
        return;
    struct dirent *entry;
    while ((entry = readdir(proc))) {
        int pid = atoi(entry->d_name);
        if (pid <= 0 || parent_of(pid) != root)
            continue;
        kill(pid, sig);
        signal_descendants(pid, sig);
    }
    closedir(proc);
}

int NtSuspendProcess(void *process_handle)
{
    (void)process_handle;
    signal_descendants(getpid(), SIGSTOP);
    return 0;
}

int NtResumeProcess(void *process_handle)
{
    (void)process_handle;
    signal_descendants(getpid(), SIGCONT);
    return 0;
}
