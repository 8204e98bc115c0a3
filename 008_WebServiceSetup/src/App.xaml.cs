using System.Windows;

namespace WebServiceSetup
{
	/// <summary>
	/// The installer of Pyramid's web service; it starts MainWindow.
	/// </summary>
	public partial class App : Application
	{
	}
}
