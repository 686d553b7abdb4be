using System.Windows;
using Accessory.Programming.Software;
using Accessory.Programming;

namespace UpdateFileGenerator
{
	/// <summary>
	/// Interaction logic for App.xaml
	/// </summary>
	public partial class App : Application
	{
	}
}
