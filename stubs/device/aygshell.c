/* Stand-in for the Windows CE device's aygshell: SHFullScreen only, which answers TRUE. */
int SHFullScreen(void *hwnd, int state)
{
    return 1;
}
