using System;
using System.Windows.Forms;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Start of the client program.
	/// </summary>
	public static class Program
	{
		[STAThread]
		static void Main()
		{
			Application.EnableVisualStyles();
			Application.Run(new LorraNorMainWnd());
		}
	}
}
