/// <summary>
/// The console's 16-bit text-attribute word: foreground and background colours and their
/// intensity.
/// </summary>
public enum ConsoleColor : ushort
{
	Blue = 0x1,
	Green = 0x2,
	Red = 0x4,
	White = Red | Green | Blue,
	Intensified = 0x8,
	RedBG = 0x40,
	IntensifiedBG = 0x80,
	Underline = 0x8000
}
