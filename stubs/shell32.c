/* Stand-in for the Windows shell's shell32.dll, which cannot be had here. Built as
 * libshell32.so, which Mono loads for [DllImport("shell32.dll")]. It holds only
 * SHChangeNotify, as Form1 declares it; with no shell to tell of changed file
 * associations, it does nothing. */
void SHChangeNotify(int wEventId, int uFlags, int dwItem1, int dwItem2)
{
}
