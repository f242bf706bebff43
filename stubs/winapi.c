/* Stand-in for the two Windows calls of s9mailer, GetConsoleWindow (kernel32.dll) and
   ShowWindow (user32.dll), which no Windows DLL answers here. This machine has no console
   window to hide: GetConsoleWindow returns no window and ShowWindow returns 0.
   Built as libuser32.so and loaded with LD_PRELOAD (see README.md). */
void *GetConsoleWindow(void) { return 0; }

int ShowWindow(void *hwnd, int nCmdShow) { (void)hwnd; (void)nCmdShow; return 0; }
