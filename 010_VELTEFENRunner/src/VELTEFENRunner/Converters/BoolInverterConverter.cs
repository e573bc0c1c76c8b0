/*
 * WPF value converter that negates booleans in both directions and passes any other value through
 * unchanged. A bound flag can then drive the opposite state, for example disabling a control while
 * the flag is true.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using wcfDataService;

namespace VELTEFENRunner.Converters
{
    public class BoolInverterConverter : IValueConverter
    {
        private VELTEFENDataServiceClient cli;
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is bool)
                {
                    return !(bool)value;
                }
                return value;
            }
            catch (Exception ex)
            {
                // A client is created only when an error occurs. It is stored in the field and
                // replaced on each later failure.
                cli = new VELTEFENDataServiceClient();
                cli.WriteErrorLog(ex.Message, "Bool converter failed");
                Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                // On failure, Convert falls back to true and ConvertBack, below, falls back to
                // false.
                return true;
            }
        }
       
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is bool)
                {
                    return !(bool)value;
                }
                return value;
            }
            catch (Exception ex)
            {
                cli = new VELTEFENDataServiceClient();
                cli.WriteErrorLog(ex.Message, "Bool converter failed");
                Debug.WriteLine(ex.Message);
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
        }
    }
}
