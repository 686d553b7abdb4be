using System;
using System.Windows;
using System.Windows.Controls;
using System.Reflection;

namespace Accessory.Programming.Software
{
	/// <summary>
	/// Interaction logic for AboutDialog.xaml
	/// </summary>
	public partial class AboutDialog : Window
	{
		public AboutDialog()
		{
			InitializeComponent();

			Version version = Assembly.GetExecutingAssembly().GetName().Version;
			string strVersion = string.Empty;
			strVersion = string.Format("{0}.{1}.{2}", version.Major, version.Minor, version.Build);
			label2.Content = string.Format("Version: {0}", strVersion);
		}

		private void okBtn_Click(object sender, RoutedEventArgs e)
		{
			this.Close();
		}
	}
}
