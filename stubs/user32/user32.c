/* Stand-in for the Windows user32 call of the tools' dialogs (Windows is not here). Mono looks for "user32.dll"
   beside the DLL that calls it also as libuser32.dll.so: the build puts this library there under that name. Under
   Mono every form is a top-level window of its own, so re-parenting it to the desktop (0) leaves it as it is; no
   previous parent is given back (0). */
void *SetParent(void *hWndChild, void *hWndNewParent)
{
    return 0;
}
