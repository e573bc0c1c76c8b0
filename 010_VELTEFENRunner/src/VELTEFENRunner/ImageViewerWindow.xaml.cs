/*
 * Window that sets a fresh image viewer view model as its data context and raises a flag once it
 * has closed.
 */
namespace VELTEFENRunner {
    /// <summary>
    /// Interaction logic for ImageViewerWindow.xaml
    /// </summary>
    public partial class ImageViewerWindow : System.Windows.Window {
        /// <summary>
        /// Starts false and is set only in OnClosed, never reset; a closed WPF window cannot be
        /// shown again.
        /// </summary>
        public bool IsClosed { get; private set; }

        public ImageViewerWindow() { InitializeComponent(); DataContext = new ViewModels.ImageViewerViewModel(); }

        protected override void OnClosed(System.EventArgs e) {
            base.OnClosed(e);
            IsClosed = true;
        }
    }
}
