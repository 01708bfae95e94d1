/*
 * Closes a WPF window when its attached DialogResult property becomes true. A view model can bind
 * that property, or code can call SetDialogResult, and the change callback then closes the window.
 */
using System.Windows;

namespace Manager.Utilities
{
    /// <summary>
    /// Dialog closer helper to close dialog upon result
    /// </summary>
    public static class DialogCloser
    {
        public static readonly DependencyProperty DialogResultProperty =
            DependencyProperty.RegisterAttached(
                "DialogResult",
                typeof(bool?),
                typeof(DialogCloser),
                new PropertyMetadata(DialogResultChanged));
        private static void DialogResultChanged(
            DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            var window = d as Window;
            // Only true closes the window; false, null, or setting the property on something that
            // is not a Window leaves everything open.
            if (window != null && e.NewValue is bool && (bool)e.NewValue == true)
                window.Close();
        }

        /// <summary>
        /// Set dialog result
        /// </summary>
        public static void SetDialogResult(Window target, bool? value)
        {
            target.SetValue(DialogResultProperty, value);
        }
    }
}
