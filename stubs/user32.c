/* Stand-in for GetAsyncKeyState of user32, a Windows DLL (the keyboard is a device). Mono looks
   up Lib "user32" as libuser32.so, which the build puts beside BackplotX.exe. No key is down. */
short GetAsyncKeyState(int vKey)
{
    (void)vKey;
    return 0;
}
