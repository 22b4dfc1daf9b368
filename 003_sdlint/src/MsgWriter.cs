using System;

public class MsgWriter
{
	public static void WriteMessage(string sBanner, string sBody, int nIndent, ConsoleColor coBanner, ConsoleColor coBody)
	{
		ConsoleColor coOld=ConsoleEx.Color;
		ConsoleEx.Color=coBanner;

		string format=string.Format("{{0,-{0}}}",Math.Max(0, nIndent));
		Console.Write(format,sBanner);

		ConsoleEx.Color=coOld;

		int n=0;
		int c=sBody.Length;
		// Characters per body line, at least 2 so that each line moves on. For example, Left 0,
		// Right 79 and indent 10 give 68.
		int nChars=Math.Max(2, ConsoleEx.ScreenSize.Right-ConsoleEx.ScreenSize.Left-nIndent-1);
		int j;
		while(n+nChars < c)
		{
			// try to find blank
			j=n+nChars;
			for( ; j >n+5; --j)
				if(sBody.Substring(j,1)==" ")
					break;
			// When no blank is found after n+5, the line breaks hard and writes nChars-1
			// characters.
			if(j<=n+5)
				j=n+nChars-2;

			ConsoleEx.Color=coBody;
			// The chunk includes the blank at j.
			Console.Write(sBody.Substring(n,j-n+1));
			ConsoleEx.Color=coOld;
			Console.WriteLine();

			ConsoleEx.Color=coBanner;
			Console.Write(format,"");
			ConsoleEx.Color=coOld;
			n=j+1;
		}
		ConsoleEx.Color=coBody;
		Console.Write(sBody.Substring(n));
		ConsoleEx.Color=coOld;
		Console.WriteLine();
	}
}
