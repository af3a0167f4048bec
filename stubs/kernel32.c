/* Stand-in for Windows' kernel32.dll, for running AZM.exe under Mono on other systems.
   It holds only AttachConsole, which MainModule.main calls first. A program started here
   already writes to the console that started it, so there is nothing to attach: it does
   nothing and reports failure (0), which main() does not check. */
int AttachConsole(int dwProcessId)
{
    (void)dwProcessId;
    return 0;
}
