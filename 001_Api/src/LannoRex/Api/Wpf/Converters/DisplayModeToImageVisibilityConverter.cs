/*
 * Maps a ControllerDisplayMode value to the visibility of an image element: collapsed for the two
 * text-only modes, visible for every other mode; the conversion is one way.
 */
namespace LannoRex.Api.Wpf.Converters
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    [ValueConversion(typeof(ControllerDisplayMode), typeof(Visibility))]
    public class DisplayModeToImageVisibilityConverter : IValueConverter
    {
        public object Convert(
          object value,
          Type targetType,
          object parameter,
          CultureInfo culture)
        {
            // Enum.ToObject accepts the enum itself or its underlying integer, so a boxed int from
            // a binding converts too; a null or non-integral value throws.
            var enumFromValue = (ControllerDisplayMode)Enum.ToObject(typeof(ControllerDisplayMode), value);
            if (enumFromValue == ControllerDisplayMode.TextOnly || enumFromValue == ControllerDisplayMode.ShortTextOnly)
                return Visibility.Collapsed;
            return Visibility.Visible;
        }

        public object ConvertBack(
          object value,
          Type targetType,
          object parameter,
          CultureInfo culture)
        {
            // Binding.DoNothing leaves the source unchanged when the target is edited.
            return Binding.DoNothing;
        }
    }
}
