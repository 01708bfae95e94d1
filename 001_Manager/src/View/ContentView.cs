/*
 * Abstract base for views that need to reach their hosting page. ContentViewHost is a dependency
 * property that can be set by binding and defaults to null, so callers use it with a null check.
 */
using Manager.Pages;
using System.Windows;
using System.Windows.Controls;

namespace Manager.View
{
    public abstract class ContentView : ContentControl
    {

        protected ContentView()
        { }

        public static readonly DependencyProperty ContentViewHostProperty =
            DependencyProperty.Register("ContentViewHost", typeof(ContentPage), typeof(ContentView),
                new UIPropertyMetadata(null));

        public ContentPage ContentViewHost
        {
            get { return (ContentPage)GetValue(ContentViewHostProperty); }
            set { SetValue(ContentViewHostProperty, value); }
        }
    }
}
