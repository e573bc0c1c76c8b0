/*
 * Draws a circular progress gauge. Value is clamped to 0–100, and each change or resize turns it
 * into a point on the ellipse edge, which ends the progress line and arc. Progress starts at the
 * left middle and runs clockwise over the top.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace LannoRex.Api.Wpf
{
    /// <summary>
    /// Interaction logic for CircularProgressIndicator.xaml
    /// </summary>
    [ToolboxItem(false)]
    public partial class CircularProgressIndicator : UserControl
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
                "Value", typeof(double), typeof(CircularProgressIndicator),
                new FrameworkPropertyMetadata(OnPropertyChanged, CoerceValue));

        private static void OnPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue != null)
                (d as CircularProgressIndicator).UpdateIndicator((double)e.NewValue);
        }

        private static object CoerceValue(DependencyObject d, object baseValue)
        {
            return Math.Min(100, Math.Max(0, (double)baseValue));
        }

        public double Value
        {
            get { return (double)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }
        public CircularProgressIndicator()
        {
            InitializeComponent();
            UpdateIndicator(0);
        }

        private void UpdateIndicator(double value)
        {
            // Out-of-range values reach this only through a direct call, because the property
            // coerces them. 100 is moved to 99.9 so the endpoint does not land back on the start
            // point, where the arc would be empty.
            if (value < 0 || value > 100)
                return;
            else if (value == 100)
                value = 99.9;

            // Example: 25 maps to 90 degrees, plus 180 gives 270, so cos is 0, sin is -1 and the
            // point is the top centre; 0 gives the left middle.
            value = (value / 100) * 360;
            value += 180;
            double angle = value / 180 * Math.PI;
            Point p = new Point();
            p.X = (this.Width / 2) * Math.Cos(angle) + this.Width / 2;
            p.Y = (this.Height / 2) * Math.Sin(angle) + this.Height / 2;
            // A point below the centre means more than half is done. For example, 60 gives 396
            // degrees with a positive sine, so the arc must take the long way round.
            progressArc.IsLargeArc = p.Y > (this.Height / 2);
            progressLine.Point = p;
        }

        private void ContentControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            double w = e.NewSize.Width;
            double h = e.NewSize.Height;

            bgEllipse.Width = w;
            bgEllipse.Height = h;

            arcStart.StartPoint = new Point(0, h / 2);
            centerLine.Point = new Point(w / 2, h / 2);
            UpdateIndicator(this.Value);
            progressArc.Size = new Size(w / 2, h / 2);
            progressArc.Point = new Point(0, h / 2);
        }
    }
}
