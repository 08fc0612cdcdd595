/*
 * Starts the VAT reporter by running its main window on an STA thread.
 */
using System;
using System.Windows.Forms;

namespace VATGenerator
{
	static class Program
	{
		[STAThread]
		static void Main()
		{
			Application.Run(new frmMain());
		}
	}
}
