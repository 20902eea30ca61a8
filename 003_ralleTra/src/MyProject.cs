using Microsoft.VisualBasic.Devices;

namespace ralleTra.My
{
	/// <summary>The VB "My" object that ETLogs uses: the machine's file system through Microsoft.VisualBasic.</summary>
	internal static class MyProject
	{
		internal static readonly Computer Computer = new Computer();
	}
}
