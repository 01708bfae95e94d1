/*
 * Hides and re-shows GridView columns through an attached IsVisible property, because a
 * GridViewColumn has no visibility of its own. Setting it to false stores the column's width in
 * the attached OriginalWidth, shrinks the column to zero width and replaces its header style with
 * the application resource "disabledColumn". Setting it back to true restores the stored width and
 * the header style kept in a weak table. Both attached properties are stored on the column itself.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace Manager.Utilities
{
    public class GridViewColumnVisibilityManager
    {
        /// <summary>
        /// Style
        /// 
        /// </summary>
        static private ConditionalWeakTable<GridViewColumn, Style> Style = new ConditionalWeakTable<GridViewColumn, Style>();

        public static bool GetIsVisible(DependencyObject obj)
        {
            return (bool)obj.GetValue(IsVisibleProperty);
        }
        public static void SetIsVisible(DependencyObject obj, bool value)
        {
            obj.SetValue(IsVisibleProperty, value);
        }

        // UI Binding apis
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.RegisterAttached(
                "IsVisible",
                typeof(bool),
                typeof(GridViewColumnVisibilityManager),
                new UIPropertyMetadata(true, OnIsVisibleChanged));

        public static double GetOriginalWidth(DependencyObject obj)
        {
            return (double)obj.GetValue(OriginalWidthProperty);
        }

        public static void SetOriginalWidth(DependencyObject obj, double value)
        {
            obj.SetValue(OriginalWidthProperty, value);
        }

        /// <summary>
        /// Defaults to NaN, which GridViewColumn treats as automatic width, so restoring a column
        /// whose width was never stored makes it auto-size.
        /// </summary>
        public static readonly DependencyProperty OriginalWidthProperty =
            DependencyProperty.RegisterAttached(
            "OriginalWidth",
            typeof(double),
            typeof(GridViewColumnVisibilityManager),
            new PropertyMetadata(double.NaN));
        /// <summary>
        /// Called only when IsVisible actually changes; the default is true, so a column that never
        /// sets it is left alone.
        /// </summary>
        private static void OnIsVisibleChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            GridViewColumn gridViewColumn = d as GridViewColumn;

            if (gridViewColumn == null)
            {
                return;
            }

            if (!GetIsVisible(gridViewColumn))
            {
                SetOriginalWidth(gridViewColumn, gridViewColumn.Width);

                gridViewColumn.Width = 0;

                Style beforeStyle = null;
                // The header style is saved only the first time a column is hidden, since
                // ConditionalWeakTable.Add throws on an existing key. Later hides keep the style
                // from before any hiding, not the disabled one.
                if (!Style.TryGetValue(gridViewColumn, out beforeStyle))
                    Style.Add(gridViewColumn, gridViewColumn.HeaderContainerStyle);

                gridViewColumn.HeaderContainerStyle = Application.Current.FindResource("disabledColumn") as Style;
            }
            else
            {
                // Only a column still at zero width is restored; if it was resized while hidden,
                // its width and header style stay as they are.
                if (gridViewColumn.Width == 0)
                {
                    gridViewColumn.Width = GetOriginalWidth(gridViewColumn);
                    Style beforeStyle = null;
                    if (Style.TryGetValue(gridViewColumn, out beforeStyle))
                    {
                        gridViewColumn.HeaderContainerStyle = beforeStyle;
                    }
                }
            }
        }
    }
}
