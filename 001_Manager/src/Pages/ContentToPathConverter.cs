/*
 * Value converter that builds an open path outline from a ContentPresenter's width, with the
 * height fixed at 40. The figure starts at the origin and runs down the left edge. It rounds the
 * bottom-left corner with a curve and runs along the bottom to the scaled width. It then curves up
 * to the top edge beyond that width.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;
using System.Windows.Media;

namespace Manager.Pages
{
    public class ContentToPathConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            PathSegmentCollection points = new PathSegmentCollection(4);
            ContentPresenter control = (ContentPresenter)value;

            double controlHeight = 40.0;
            // The width is scaled by 1.25, with a floor of 10: an ActualWidth of 80 gives 100, and
            // one of 8 gives 10.
            double controlWidth = control.ActualWidth > 10 ? control.ActualWidth * 1.25 : 10.0;

            points.Add(new LineSegment(new Point(0, controlHeight * 0.70), true));
            points.Add(new BezierSegment(new Point(0, controlHeight * 0.90), new Point(controlHeight * 0.10, controlHeight), new Point(controlHeight * 0.30, controlHeight), true));
            points.Add(new LineSegment(new Point(controlWidth, controlHeight), true));
            // The final curve ends on the top edge at controlWidth + 52, for example at 152 when
            // controlWidth is 100.
            points.Add(new BezierSegment(new Point(controlWidth + (controlHeight * 0.60), controlHeight), new Point(controlWidth + controlHeight, 0.0), new Point(controlWidth + (controlHeight * 1.3), 0.0), true));

            PathFigure figure = new PathFigure(new Point(0, 0), points, false);

            return new PathGeometry { Figures = { figure } };
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
