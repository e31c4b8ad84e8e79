/* Stands in for Windows' user32.dll window hooks, as 010 (JalriLin) declares them: SetWindowsHookEx,
 * CallNextHookEx, UnhookWindowsHookEx and SetDlgItemText (plain, A and W). As in Windows, each thread's hooks form
 * a chain, newest first; the first WH_CBT hook of a thread is called with HCBT_ACTIVATE (wParam the window, lParam a
 * CBTACTIVATESTRUCT) when a window of that thread is activated, and passes the call on with CallNextHookEx;
 * SetDlgItemText sets the text of the item a dialog numbers nIDDlgItem. The windows here are Mono's
 * System.Windows.Forms ones: when a thread sets a hook, this library loads its companion User32Windows.dll (beside
 * it, see User32Windows.cs) into the running Mono; the companion reports the windows the thread activates
 * (User32StandIn_Activate) and sets the dialog items' texts (the entry it hands in with User32StandIn_Windows). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/syscall.h>
#include <unistd.h>

#define WH_CBT 5
#define HCBT_ACTIVATE 5

typedef int (*HOOKPROC)(int code, intptr_t wParam, intptr_t lParam);
typedef int (*SETITEMTEXT)(intptr_t window, int item, const char *text); /* UTF-8 */

typedef struct Hook { int handle, type; uint32_t thread; HOOKPROC proc; struct Hook *next; } Hook;
typedef struct { int fMouse; intptr_t hWndActive; } CBTACTIVATESTRUCT;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Hook *hooks; /* newest first */
static int last_handle;
static SETITEMTEXT set_item_text;

/* The id kernel32's GetCurrentThreadId gives (stubs/native/kernel32). */
static uint32_t this_thread(void) { return (uint32_t)syscall(SYS_gettid); }

static int hook_applies(const Hook *h, int type, uint32_t thread)
{
    return h->type == type && (h->thread == 0 || h->thread == thread);
}

/* Loads the companion into the running Mono (its embedding API) and calls User32StandIn.Windows.Attach(), which
 * watches the calling thread's windows. Outside Mono the hooks are kept but no window is reported. */
static void attach_windows(void)
{
    void *(*domain_get)(void) = (void *(*)(void))dlsym(RTLD_DEFAULT, "mono_domain_get");
    void *(*assembly_open)(void *, const char *) = (void *(*)(void *, const char *))dlsym(RTLD_DEFAULT, "mono_domain_assembly_open");
    void *(*get_image)(void *) = (void *(*)(void *))dlsym(RTLD_DEFAULT, "mono_assembly_get_image");
    void *(*class_from_name)(void *, const char *, const char *) = (void *(*)(void *, const char *, const char *))dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*method_from_name)(void *, const char *, int) = (void *(*)(void *, const char *, int))dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    void *(*runtime_invoke)(void *, void *, void **, void **) = (void *(*)(void *, void *, void **, void **))dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    Dl_info self;
    char path[4096];
    char *slash;
    void *assembly, *klass, *attach, *exc = NULL;

    if (!domain_get || !assembly_open || !get_image || !class_from_name || !method_from_name || !runtime_invoke)
        return;
    if (!dladdr((void *)attach_windows, &self) || !self.dli_fname)
        return;
    snprintf(path, sizeof path - 32, "%s", self.dli_fname);
    slash = strrchr(path, '/');
    strcpy(slash ? slash + 1 : path, "User32Windows.dll");
    if (!(assembly = assembly_open(domain_get(), path)))
        return;
    klass = class_from_name(get_image(assembly), "User32StandIn", "Windows");
    attach = klass ? method_from_name(klass, "Attach", 0) : NULL;
    if (attach)
        runtime_invoke(attach, NULL, NULL, &exc);
}

intptr_t SetWindowsHookEx(int idHook, HOOKPROC lpfn, intptr_t hmod, uint32_t dwThreadId)
{
    Hook *h;
    (void)hmod;
    if (!lpfn || !(h = calloc(1, sizeof *h)))
        return 0;
    pthread_mutex_lock(&lock);
    h->handle = ++last_handle;
    h->type = idHook;
    h->thread = dwThreadId;
    h->proc = lpfn;
    h->next = hooks;
    hooks = h;
    pthread_mutex_unlock(&lock);
    if (idHook == WH_CBT)
        attach_windows();
    return h->handle;
}
intptr_t SetWindowsHookExA(int idHook, HOOKPROC lpfn, intptr_t hmod, uint32_t dwThreadId) { return SetWindowsHookEx(idHook, lpfn, hmod, dwThreadId); }
intptr_t SetWindowsHookExW(int idHook, HOOKPROC lpfn, intptr_t hmod, uint32_t dwThreadId) { return SetWindowsHookEx(idHook, lpfn, hmod, dwThreadId); }

int UnhookWindowsHookEx(intptr_t hhk)
{
    Hook **p, *found = NULL;
    pthread_mutex_lock(&lock);
    for (p = &hooks; *p; p = &(*p)->next)
        if ((*p)->handle == (int)hhk) { found = *p; *p = found->next; break; }
    pthread_mutex_unlock(&lock);
    free(found);
    return found != NULL;
}

/* The hook after hhk in its chain (same type, same thread), called as Windows calls it; 0 at the chain's end. */
intptr_t CallNextHookEx(intptr_t hhk, int nCode, intptr_t wParam, intptr_t lParam)
{
    Hook *h, *next = NULL;
    uint32_t thread = this_thread();
    pthread_mutex_lock(&lock);
    for (h = hooks; h && h->handle != (int)hhk; h = h->next)
        ;
    if (h)
        for (next = h->next; next && !hook_applies(next, h->type, thread); next = next->next)
            ;
    pthread_mutex_unlock(&lock);
    return next ? next->proc(nCode, wParam, lParam) : 0;
}

/* From the companion: a window of the calling thread is activated (previous: the one that was). */
int User32StandIn_Activate(intptr_t window, intptr_t previous)
{
    CBTACTIVATESTRUCT cbt = { 0, previous };
    Hook *h;
    uint32_t thread = this_thread();
    pthread_mutex_lock(&lock);
    for (h = hooks; h && !hook_applies(h, WH_CBT, thread); h = h->next)
        ;
    pthread_mutex_unlock(&lock);
    return h ? h->proc(HCBT_ACTIVATE, window, (intptr_t)&cbt) : 0;
}

/* From the companion: the entry that sets a dialog item's text. */
void User32StandIn_Windows(SETITEMTEXT setItemText) { set_item_text = setItemText; }

int SetDlgItemText(intptr_t hDlg, int nIDDlgItem, const char *lpString)
{
    return set_item_text ? set_item_text(hDlg, nIDDlgItem, lpString ? lpString : "") : 0;
}
int SetDlgItemTextA(intptr_t hDlg, int nIDDlgItem, const char *lpString) { return SetDlgItemText(hDlg, nIDDlgItem, lpString); }

int SetDlgItemTextW(intptr_t hDlg, int nIDDlgItem, const uint16_t *lpString)
{
    size_t n = 0, i, o = 0;
    char *s;
    int r;
    while (lpString && lpString[n]) n++;
    if (!(s = malloc(n * 3 + 1)))
        return 0;
    for (i = 0; i < n; i++) {
        uint32_t c = lpString[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && lpString[i + 1] >= 0xDC00 && lpString[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (lpString[++i] - 0xDC00);
        if (c < 0x80) s[o++] = (char)c;
        else if (c < 0x800) { s[o++] = (char)(0xC0 | c >> 6); s[o++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { s[o++] = (char)(0xE0 | c >> 12); s[o++] = (char)(0x80 | ((c >> 6) & 0x3F)); s[o++] = (char)(0x80 | (c & 0x3F)); }
        else { s[o++] = (char)(0xF0 | c >> 18); s[o++] = (char)(0x80 | ((c >> 12) & 0x3F)); s[o++] = (char)(0x80 | ((c >> 6) & 0x3F)); s[o++] = (char)(0x80 | (c & 0x3F)); }
    }
    s[o] = 0;
    r = SetDlgItemText(hDlg, nIDDlgItem, s);
    free(s);
    return r;
}
