using System;
using System.Runtime.InteropServices;

/// <summary>
/// Support: Calls to win32 APIs
/// </summary>
public class Win32
{
	/// <summary>
	/// Retrieves character type information for the characters in a string
	/// </summary>
	[DllImport("kernel32.dll",
			   EntryPoint = "GetStringTypeEx", CharSet=CharSet.Auto)]
	public static extern int GetStringTypeEx(
		  int lcid,	// Locale
		  int dwInfoType,	// String type
		  string pszSrcStr,	// String buffer address
		  int cch,			// String buffer length
		  IntPtr lpCharType	// Character type buffer address
		  );

	[DllImport("kernel32")]
	public static extern bool GetConsoleScreenBufferInfo(
	  IntPtr consoleOutput,    // handle to console screen buffer (output)
	  out ConsoleScreenBufferInfo info  // address of result buffer
	);

	/// <summary>
	/// Field order and types follow the native layout, because the API fills this struct directly.
	/// </summary>
	public struct ConsoleScreenBufferInfo
	{
		public Coord Size;
		public Coord CursorPosition;
		public ConsoleColor Attributes;
		public SmallRect Window;
		public Coord MaximumWindowSize;
	}

	public struct SmallRect
	{
		public Int16 Left;
		public Int16 Top;
		public Int16 Right;
		public Int16 Bottom;
	}

   [DllImport("kernel32")]
	public static extern IntPtr GetConsoleWindow();

	[DllImport("kernel32")]
	public static extern IntPtr GetStdHandle(
		int handle
	);

	[DllImport("kernel32")]
	public static extern bool SetConsoleTextAttribute(
		IntPtr hConsoleOutput,   // handle to screen buffer
		ConsoleColor wAttributes          // text and background colors
	);

	public static bool FPunctFromStringType(char ch)
	{
		// Two bytes hold the one 16-bit type word returned for the single character passed; the
		// buffer is freed in finally even if the call throws.
		IntPtr bufHandle = Marshal.AllocHGlobal(2);
		try
		{
			Win32.GetStringTypeEx(1024,1,ch.ToString(),1,bufHandle);
			short iOut=Marshal.ReadInt16(bufHandle);
			// Only the 16 flag of that word decides the result; other bits are ignored.
			return (iOut&16)==16;
		}
		finally
		{
			Marshal.FreeHGlobal(bufHandle);
		}
	}
}
