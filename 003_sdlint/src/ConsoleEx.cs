using System;

/// <summary>
/// A Class to incorporate additional functionality into the Console class
/// The default class is to narrow to do serious work in.
/// 
/// Initialization fails when no console window is attached,
/// so this class cannot be used with Forms.
/// </summary>
public class ConsoleEx
{
	const int STD_INPUT_HANDLE = -10;
	const int STD_OUTPUT_HANDLE = -11;
	const int STD_ERROR_HANDLE = -12;
	static IntPtr m_hConsole;
	
	static bool m_fInitialized;
	
	private  ConsoleEx()
	{
		Initialize();
	}

	public static void Initialize()
	{
		if(m_fInitialized)
			return;
		
		IntPtr hwnd=Win32.GetConsoleWindow();		// zero when no console is attached
		// This is set before the check, so the exception is thrown only once; later calls return
		// early and keep a zero handle.
		m_fInitialized=true;
		if(hwnd==IntPtr.Zero)
			throw new Exception("Cannot use PConsole with Windows applications");
		m_hConsole = Win32.GetStdHandle(STD_OUTPUT_HANDLE);
	}
	public static Win32.SmallRect ScreenSize
	{
		get
		{
			return Info.Window;
		}
	}

	public static Coord BufferSize
	{
		get
		{
			return Info.Size;
		}
	}

	public static Coord MaximumScreenSize
	{
		get
		{
			return Info.MaximumWindowSize;
		}
	}
	public static IntPtr Buffer
	{
		get
		{
			// This initializes on first use, so the properties work without an explicit Initialize
			// call.
			if(!m_fInitialized)
				Initialize();
			return m_hConsole;
		}
	}

	private static Win32.ConsoleScreenBufferInfo Info
	{
		get
		{		
			Win32.ConsoleScreenBufferInfo csbi=new Win32.ConsoleScreenBufferInfo();
			IntPtr hConsole=Buffer;
			// With a zero handle the API is skipped, and a default struct with all fields zero is
			// returned.
			if(hConsole!=IntPtr.Zero)
				Win32.GetConsoleScreenBufferInfo(hConsole, out csbi);
			return csbi;
		}
	}
	public static ConsoleColor Color
	{
		set
		{
			IntPtr hConsole=Buffer;
			if(hConsole!=IntPtr.Zero)
				Win32.SetConsoleTextAttribute(hConsole, value);
		}
		get
		{
			return Info.Attributes;
		}
	}
}
