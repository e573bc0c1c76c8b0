/*
 * Picks the long status text for an update state from a three-value WPF multi-binding: the state,
 * an optional text for ReadyToApply and an optional text for NoUpdateAvailable. The other states
 * always get their fixed resource string. A custom text that is null or empty also falls back to
 * the resource string for its state.
 */
namespace LannoRex.Api.Wpf.Converters {
    [System.Windows.Data.ValueConversionAttribute(typeof(UpdateState), typeof(string))]
    public class UpdateStateToLongTextConverter : System.Windows.Data.IMultiValueConverter {
        public object Convert(object[] values, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            if (values == null) {
                throw new System.ArgumentNullException(ResourceStrings.GetString("", 62791));
            }
            // Any count other than three returns UnsetValue, so the binding shows its
            // FallbackValue.
            if (values.Length != 3) {
                return System.Windows.DependencyProperty.UnsetValue;
            }
            // values[0] must be a boxed enum or integral value or Enum.ToObject throws; an
            // undefined number matches no case and returns the empty string set below.
            UpdateState state = (UpdateState)System.Enum.ToObject(typeof(UpdateState), values[0]);
            // ToString turns any bound object into override text, while a null source stays null
            // and so selects the resource default in its case.
            string readyText = values[1]?.ToString();
            string noUpdateText = values[2]?.ToString();
            string text = string.Empty;
            switch (state) {
            case UpdateState.Idle:
                text = LannoRex.Api.Properties.Resources.cty;
                break;
            case UpdateState.Checking:
                text = LannoRex.Api.Properties.Resources.ctv;
                break;
            case UpdateState.NoUpdateAvailable:
                if (!string.IsNullOrEmpty(noUpdateText)) {
                    text = noUpdateText;
                } else {
                    text = LannoRex.Api.Properties.Resources.cua;
                }
                break;
            case UpdateState.Downloading:
                text = LannoRex.Api.Properties.Resources.ctw;
                break;
            case UpdateState.ReadyToApply:
                if (!string.IsNullOrEmpty(readyText)) {
                    text = readyText;
                } else {
                    text = LannoRex.Api.Properties.Resources.cub;
                }
                break;
            case UpdateState.Updating:
                text = LannoRex.Api.Properties.Resources.cud;
                break;
            }
            return text;
        }
        /// <summary>
        /// Binding.DoNothing keeps this one-way, so edits on the target never reach the sources.
        /// </summary>
        public object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture) {
            return new object[]{System.Windows.Data.Binding.DoNothing};
        }
    }
}
