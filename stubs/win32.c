/*
 * Stand-in for the Windows DLLs that OhMyDog.exe calls (kernel32, user32, avicap32), for the
 * capture device behind avicap32 and for the Windows help viewer. Built on non-Windows systems
 * as libkernel32.so, libuser32.so and libavicap32.so beside the exe; only the called functions.
 * The camera is one device at index 0 whose frame is a blank 320x240 bitmap, put on the
 * program's clipboard through Mono's embedding API (the mono executable exports it).
 */
#include <stdio.h>
#include <unistd.h>
#include <mono/jit/jit.h>
#include <mono/metadata/debug-helpers.h>

#define WM_CAP_DRIVER_CONNECT 0x40A
#define WM_CAP_EDIT_COPY 0x41E
#define HELP_QUIT 2

void Sleep(int ms) { usleep(ms * 1000); }

int capGetDriverDescriptionA(short index, char *name, int cbName, char *ver, int cbVer)
{
    if (index != 0) return 0;
    snprintf(name, cbName, "Stand-in camera");
    snprintf(ver, cbVer, "1.0");
    return 1;
}

int capCreateCaptureWindowA(const char *title, int style, int x, int y, int w, short h, int parent, int id)
{
    static int windows;
    return ++windows;
}

/* Creates an object of ns.name through the constructor that fits sig, such as ".ctor(int,int)". */
static MonoObject *create(const char *assembly, const char *ns, const char *name, const char *sig, void **args)
{
    MonoClass *klass = mono_class_from_name(mono_image_loaded(assembly), ns, name);
    MonoMethodDesc *desc = mono_method_desc_new(sig, 0);
    MonoMethod *ctor = mono_method_desc_search_in_class(desc, klass);
    MonoObject *obj = mono_object_new(mono_domain_get(), klass);
    mono_method_desc_free(desc);
    mono_runtime_invoke(ctor, obj, args, NULL);
    return obj;
}

/* Clipboard.SetDataObject(New DataObject(New Bitmap(320, 240))) */
static void copy_frame(void)
{
    int width = 320, height = 240;
    void *size[] = { &width, &height };
    void *frame[] = { create("System.Drawing", "System.Drawing", "Bitmap", ":.ctor(int,int)", size) };
    void *data[] = { create("System.Windows.Forms", "System.Windows.Forms", "DataObject", ":.ctor(object)", frame) };
    MonoClass *clipboard = mono_class_from_name(mono_image_loaded("System.Windows.Forms"), "System.Windows.Forms", "Clipboard");
    mono_runtime_invoke(mono_class_get_method_from_name(clipboard, "SetDataObject", 1), NULL, data, NULL);
}

int SendMessageA(int hwnd, int msg, int wParam, int lParam)
{
    if (msg == WM_CAP_DRIVER_CONNECT) return wParam == 0;
    if (msg == WM_CAP_EDIT_COPY) copy_frame();
    return 1;
}

int SetWindowPos(int hwnd, int after, int x, int y, int cx, int cy, int flags) { return 1; }

int DestroyWindow(int hwnd) { return 1; }

/* The help viewer: prints the help file to standard output. */
int WinHelpA(int hwnd, const char *file, int command, const char *data)
{
    char path[4096];
    int i, c;
    FILE *f;

    if (command == HELP_QUIT) return 1;
    for (i = 0; file[i] && i < (int)sizeof(path) - 1; i++) path[i] = file[i] == '\\' ? '/' : file[i];
    path[i] = 0;
    if (!(f = fopen(path, "r"))) return 0;
    while ((c = fgetc(f)) != EOF) putchar(c);
    fclose(f);
    fflush(stdout);
    return 1;
}
