using System;
using System.Windows;

namespace apsUtils
{
    /// <summary>
    /// The tool's message box. Callable from any thread: the box is shown on the UI thread, over
    /// the given owner when there is one.
    /// </summary>
    public static class CustomMessageBox
    {
        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button, MessageBoxImage image)
        {
            return Show(null, text, caption, button, image);
        }

        public static MessageBoxResult Show(Window owner, string text, string caption, MessageBoxButton button, MessageBoxImage image)
        {
            Func<MessageBoxResult> show = () => owner != null && owner.IsLoaded
                ? MessageBox.Show(owner, text, caption, button, image)
                : MessageBox.Show(text, caption, button, image);
            var dispatcher = owner != null ? owner.Dispatcher : Application.Current?.Dispatcher;
            if (dispatcher == null || dispatcher.CheckAccess())
            {
                return show();
            }
            return dispatcher.Invoke(show);
        }
    }
}
