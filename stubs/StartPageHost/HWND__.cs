// Stands in for HWND__, the native window handle type: only ever used as a pointer holding the
// host window's handle value.
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 4)]
public struct HWND__
{
	private int value;
}
