/*
 * Formats a bound value as a string for display with the binding's culture, using a format string
 * from the resource table; the conversion is one way.
 */
namespace LannoRex.Api.Wpf.Converters
{
    using System;
    using System.Globalization;
    using System.Windows.Data;

    [ValueConversion(typeof(DateTime), typeof(string))]
    public class DateTimeToDateStringConverter : IValueConverter
    {
        public object Convert(
          object value,
          Type targetType,
          object parameter,
          CultureInfo culture)
        {
            // A null value formats as an empty string.
            return string.Format(culture, ResourceStrings.GetString("", 62629), value);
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
