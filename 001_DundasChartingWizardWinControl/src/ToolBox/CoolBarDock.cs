using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Dundas.Charting.Wizard.WinControl.ToolBox
{
	/// <summary>
	/// A dock area that holds cool bars; CoolBarDockDictionary keeps them by name.
	/// </summary>
	[Description("Cool Bar Dock control")]
	public class CoolBarDock : Panel
	{
	}
}
