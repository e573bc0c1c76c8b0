/*
 * Maps a ControllerDisplayMode value to the visibility of a text element: collapsed only for
 * ImageOnly, visible for every other mode; the conversion is one way.
 */
namespace LannoRex.Api.Wpf.Converters
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    [ValueConversion(typeof(ControllerDisplayMode), typeof(Visibility))]
    public class DisplayModeToTextVisibilityConverter : IValueConverter
    {
        public object Convert(
          object value,
          Type targetType,
          object parameter,
          CultureInfo culture)
        {
            // Collapsed rather than Hidden frees the layout space, and any numeric value with no
            // named mode counts as visible.
            return ( ControllerDisplayMode ) Enum.ToObject(typeof( ControllerDisplayMode ), value) == ControllerDisplayMode.ImageOnly ? Visibility.Collapsed : Visibility.Visible;
        }

        public object ConvertBack(
          object value,
          Type targetType,
          object parameter,
          CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }
}
