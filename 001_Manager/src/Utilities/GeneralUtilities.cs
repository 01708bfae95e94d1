/*
 * Binding helpers for WPF views: two value converters, one turning a count into visibility and one
 * turning a byte size into a KB label, a ListBox behavior that keeps the newest or last item in
 * view, and an attached property that scrolls a ScrollViewer to the top on request.
 */
using System;
using System.Collections.Specialized;
using System.Data;
using System.Drawing.Imaging;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Interactivity;
using System.Windows.Controls;

namespace Manager.Utilities
{
    public class IntegerToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The value must be a boxed int or the cast throws; 3 gives Visible, while 0 and
            // negative numbers give Collapsed.
            if ((int)value > 0)
            {
                return Visibility.Visible;
            }

            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Hidden and Collapsed both convert back to 0.
            if ((Visibility)value == Visibility.Visible)
            {
                return 1;
            }

            return 0;
        }
    }

    public sealed class LongToSizeKBConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Integer division truncates, so 1536 bytes gives "1 KB" and 1023 gives "0 KB". N0
            // adds group separators from the current thread culture, not from the culture
            // argument, so 2097152 gives "2,048 KB" under en-US.
            return ((long)value / 1024).ToString("N0") + " KB";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    public sealed class ScrollIntoViewBehavior : Behavior<ListBox>
    {
        protected override void OnAttached()
        {
            ListBox listBox = this.AssociatedObject;
            // Items is cast to INotifyCollectionChanged so the behavior sees additions;
            // OnDetaching removes both handlers.
            listBox.SizeChanged += OnSizeChanged;
            ((INotifyCollectionChanged)listBox.Items).CollectionChanged += OnCollectionChanged;
        }

        protected override void OnDetaching()
        {
            ListBox listBox = this.AssociatedObject;
            listBox.SizeChanged -= OnSizeChanged;
            ((INotifyCollectionChanged)listBox.Items).CollectionChanged -= OnCollectionChanged;
        }

        private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            ListBox listBox = this.AssociatedObject;
            if (e.Action == NotifyCollectionChangedAction.Add)
            {
                // When several items arrive in one change, only the first added item is scrolled
                // to.
                listBox.ScrollIntoView(e.NewItems[0]);
            }
        }

        private void OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            ListBox listBox = this.AssociatedObject;
            int count = listBox.Items.Count;
            // Height-only changes are ignored; after a width change the last item is brought back
            // into view.
            if (e.WidthChanged && count > 0)
            {
                var item = listBox.Items[count - 1];
                listBox.ScrollIntoView(item);
            }
        }
    }

    public static class ScrollViewerExtension
    {
        /// <summary>
        /// The default is true, but the callback fires only when the value changes, so the default
        /// alone does not scroll.
        /// </summary>
        public static readonly DependencyProperty AutoScrollToTopProperty =
            DependencyProperty.RegisterAttached("AutoScrollToTop",
            typeof(bool),
            typeof(ScrollViewerExtension),
            new UIPropertyMetadata(true, OnAutoScrollToTopPropertyChanged));

        public static bool GetAutoScrollToTop(DependencyObject obj)
        {
            return (bool)obj.GetValue(AutoScrollToTopProperty);
        }

        public static void SetAutoScrollToTop(DependencyObject obj, bool value)
        {
            obj.SetValue(AutoScrollToTopProperty, value);
        }

        private static void OnAutoScrollToTopPropertyChanged(DependencyObject s, DependencyPropertyChangedEventArgs e)
        {
            var scrollViewer = (ScrollViewer)s;

            if ((bool)e.NewValue == true)
            {
                scrollViewer.ScrollToTop();
                // Resetting to false lets the next set to true count as a change and scroll again.
                // The reset re-enters this callback, which does nothing for false.
                SetAutoScrollToTop(s, false);
            }
        }
    }
}
