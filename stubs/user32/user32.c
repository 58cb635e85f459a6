/* Plain native stand-in for the two user32.dll calls that OfficeCommand's bringtofront makes.
   There is no window manager to ask here, so both report success for a window handle and
   failure for none, as Windows does for a zero handle. */
int ShowWindowAsync(void *hWnd, int nCmdShow) { (void)nCmdShow; return hWnd != 0; }
int SetForegroundWindow(void *hWnd) { return hWnd != 0; }
