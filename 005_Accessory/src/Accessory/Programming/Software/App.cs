/*
 * Empty WPF application class that takes all its behaviour from Application.
 */
using System.Windows;

namespace Accessory.Programming.Software
{
	public class App : Application
	{
	}
}
