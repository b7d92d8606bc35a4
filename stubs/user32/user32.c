/* Plain stand-in for the Windows user32 window functions that 2019AddIns' User32 class declares
   (EnumWindows, EnumChildWindows, GetWindowText, SendMessage). There are no Win32 windows on this
   machine, so the enumerations call back for none, a window has no text and a message goes nowhere.
   Built into out/libuser32.so, where Mono finds it for DllImport "user32". */
typedef int (*enum_proc)(int hwnd, int lparam);

int EnumWindows(enum_proc callback, int lparam) { return 1; }
int EnumChildWindows(int parent, enum_proc callback, int lparam) { return 1; }
int GetWindowText(int hwnd, char *text, int max) { if (max > 0) text[0] = 0; return 0; }
int GetWindowTextA(int hwnd, char *text, int max) { return GetWindowText(hwnd, text, max); }
int GetWindowTextW(int hwnd, short *text, int max) { if (max > 0) text[0] = 0; return 0; }
int SendMessage(int hwnd, int msg, int wparam, int lparam) { return 0; }
int SendMessageA(int hwnd, int msg, int wparam, int lparam) { return 0; }
int SendMessageW(int hwnd, int msg, int wparam, int lparam) { return 0; }
