/* Stands in for Schedule.dll, the product's wrapper of the Windows Task Scheduler, with the calls 006
 * daldelio's TaskScheduler declares (ANSI strings, 0 = done, 1 = failed). A plain task scheduler that keeps
 * the tasks it is given and never runs them: each task is a text file <name>.job in %windir%\Tasks (here
 * $windir/Tasks, or /tmp/Tasks where windir is not set; made where missing, as on Windows it always exists)
 * holding its program, parameters, schedule flags and user. TaskStatus reads a task back: 1 when it is not
 * there (error reading its status), 6 (not scheduled) while it has no program, 8 (no valid triggers) while it
 * has no schedule flags, else 5 (has not run). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

enum { APP, PARAMS, FLAGS, USER, LOGON, FIELDS };
static const char *names[FIELDS] = { "Application", "Parameters", "Flags", "User", "LogonType" };

typedef struct { char value[FIELDS][1024]; } Task;

static void job_path(const char *task, char *path, size_t size)
{
    const char *windir = getenv("windir");
    char dir[2048];
    snprintf(dir, sizeof dir, "%s/Tasks", windir && *windir ? windir : "/tmp");
    for (char *p = dir + 1; *p; p++) if (*p == '/') { *p = 0; mkdir(dir, 0777); *p = '/'; }
    mkdir(dir, 0777);
    snprintf(path, size, "%s/%s.job", dir, task);
    for (char *p = path + strlen(dir) + 1; *p; p++) if (*p == '/' || *p == '\\') *p = '_';
}

static int load(const char *task, Task *t)
{
    char path[4096], line[2048];
    memset(t, 0, sizeof *t);
    if (!task || !*task) return 0;
    job_path(task, path, sizeof path);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        for (int i = 0; i < FIELDS; i++) {
            size_t n = strlen(names[i]);
            if (strncmp(line, names[i], n) == 0 && line[n] == '=') snprintf(t->value[i], sizeof t->value[i], "%s", line + n + 1);
        }
    }
    fclose(f);
    return 1;
}

static int save(const char *task, const Task *t)
{
    char path[4096];
    job_path(task, path, sizeof path);
    FILE *f = fopen(path, "w");
    if (!f) return 1;
    for (int i = 0; i < FIELDS; i++) fprintf(f, "%s=%s\n", names[i], t->value[i]);
    return fclose(f) == 0 ? 0 : 1;
}

static int set(const char *task, int field, const char *value)
{
    Task t;
    if (!load(task, &t)) return 1;
    snprintf(t.value[field], sizeof t.value[field], "%s", value ? value : "");
    return save(task, &t);
}

int CreateTask(const char *TaskName)
{
    Task t;
    if (!TaskName || !*TaskName || load(TaskName, &t)) return 1;
    return save(TaskName, &t);
}

int ApplicationName(const char *TaskName, const char *Name) { return set(TaskName, APP, Name); }

int ApplicationParameter(const char *TaskName, const char *Parameter) { return set(TaskName, PARAMS, Parameter); }

int SetScheduleFlags(const char *TaskName, const char *strFlags) { return set(TaskName, FLAGS, strFlags); }

/* The task runs as UserName (iType 1: with its password, which the stand-in does not keep; 0: placeholder) */
int ChangeUser(const char *TaskName, const char *UserName, const char *Password, int iType)
{
    char type[16];
    (void)Password;
    if (set(TaskName, USER, UserName)) return 1;
    snprintf(type, sizeof type, "%d", iType);
    return set(TaskName, LOGON, type);
}

int TaskStatus(const char *TaskName)
{
    Task t;
    if (!load(TaskName, &t)) return 1;
    if (!*t.value[APP]) return 6;
    if (!*t.value[FLAGS]) return 8;
    return 5;
}
