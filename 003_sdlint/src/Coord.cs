using System;

/// <summary>
/// A console cell position or size, laid out as the native console coordinate.
/// </summary>
public struct Coord
{
	public Int16 X;
	public Int16 Y;
}
