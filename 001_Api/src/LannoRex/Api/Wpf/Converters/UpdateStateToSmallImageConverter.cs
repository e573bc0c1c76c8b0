/*
 * Picks the small status icon for an update state from a two-value WPF multi-binding. The state
 * chooses the icon, and an Exception in the second value selects the error variant for Checking,
 * Downloading and Updating. Each icon comes from a System.Drawing bitmap resource that
 * ToBitmapSource converts on first use. The result is cached in a static field shared by all
 * instances, so later calls only pick a field.
 */
namespace LannoRex.Api.Wpf.Converters {
    [System.Windows.Data.ValueConversionAttribute(typeof(UpdateState), typeof(System.Windows.Media.ImageSource))]
    public class UpdateStateToSmallImageConverter : System.Windows.Data.IMultiValueConverter {
        /// <summary>
        /// These caches are separate from the large-icon converter's, and each fills lazily the
        /// first time its state and error pair is shown.
        /// </summary>
        private static System.Windows.Media.Imaging.BitmapSource idleImage;
        private static System.Windows.Media.Imaging.BitmapSource checkingImage;
        private static System.Windows.Media.Imaging.BitmapSource checkingErrorImage;
        private static System.Windows.Media.Imaging.BitmapSource noUpdateAvailableImage;
        private static System.Windows.Media.Imaging.BitmapSource downloadingImage;
        private static System.Windows.Media.Imaging.BitmapSource downloadingErrorImage;
        private static System.Windows.Media.Imaging.BitmapSource readyToApplyImage;
        private static System.Windows.Media.Imaging.BitmapSource updatingImage;
        private static System.Windows.Media.Imaging.BitmapSource updatingErrorImage;
        /// <summary>
        /// Expects exactly the state followed by the error object; returns the matching cached
        /// BitmapSource, or null for a state with no case.
        /// </summary>
        public object Convert(object[] values, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            if (values == null) {
                throw new System.ArgumentNullException(ResourceStrings.GetString("", 60098));
            }
            // Returning UnsetValue rather than throwing lets a binding with a different source
            // count fall back to its FallbackValue.
            if (values.Length != 2) {
                return System.Windows.DependencyProperty.UnsetValue;
            }
            // Only a boxed enum or integral value converts; other types make Enum.ToObject throw
            // ArgumentException, and an undefined number such as 42 falls through to a null image.
            UpdateState state = (UpdateState)System.Enum.ToObject(typeof(UpdateState), values[0]);
            System.Windows.Media.ImageSource image = null;
            // The 'as' cast treats null, UnsetValue or any non-Exception value as no error.
            System.Exception error = values[1] as System.Exception;
            switch (state) {
            case UpdateState.Idle:
                if (idleImage == null) {
                    idleImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cut);
                }
                image = idleImage;
                break;
            case UpdateState.Checking:
                if (error == null) {
                    if (checkingImage == null) {
                        checkingImage = ToBitmapSource(LannoRex.Api.Properties.Resources.ctb);
                    }
                    image = checkingImage;
                } else {
                    if (checkingErrorImage == null) {
                        checkingErrorImage = ToBitmapSource(LannoRex.Api.Properties.Resources.ctu);
                    }
                    image = checkingErrorImage;
                }
                break;
            case UpdateState.NoUpdateAvailable:
                if (noUpdateAvailableImage == null) {
                    noUpdateAvailableImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cvb);
                }
                image = noUpdateAvailableImage;
                break;
            case UpdateState.Downloading:
                if (error == null) {
                    if (downloadingImage == null) {
                        downloadingImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cyk);
                    }
                    image = downloadingImage;
                } else {
                    if (downloadingErrorImage == null) {
                        downloadingErrorImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cup);
                    }
                    image = downloadingErrorImage;
                }
                break;
            // Resources.cvg serves both ReadyToApply and error-free Updating, converted once into
            // each of the two fields.
            case UpdateState.ReadyToApply:
                if (readyToApplyImage == null) {
                    readyToApplyImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cvg);
                }
                image = readyToApplyImage;
                break;
            case UpdateState.Updating:
                if (error == null) {
                    if (updatingImage == null) {
                        updatingImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cvg);
                    }
                    image = updatingImage;
                } else {
                    if (updatingErrorImage == null) {
                        updatingErrorImage = ToBitmapSource(LannoRex.Api.Properties.Resources.cvh);
                    }
                    image = updatingErrorImage;
                }
                break;
            }
            return image;
        }
        /// <summary>
        /// Returns Binding.DoNothing so that a change on the target writes nothing back.
        /// </summary>
        public object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture) {
            return new object[]{System.Windows.Data.Binding.DoNothing};
        }
        /// <summary>
        /// Builds a WPF BitmapSource from the bitmap's GDI handle; the zero palette, empty
        /// rectangle and empty size options keep the full image at its original size.
        /// </summary>
        private static System.Windows.Media.Imaging.BitmapSource ToBitmapSource(System.Drawing.Bitmap bitmap) {
            return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(bitmap.GetHbitmap(), System.IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
        }
    }
}
