/*
 * A templated update display that adds a close button and a details action button, found by name
 * in the applied template and wired to click handlers. The static constructor registers the two
 * properties and the bubbling CloseRequested event, points the default style at this type, and
 * shares the base's UpdateReady event. A close click raises CloseRequested from this control, so
 * handlers on it or on any ancestor receive it.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace LannoRex.Api.Wpf
{
    /// <summary>
    ///   Displays details with a details action button and a close button.
    /// </summary>
    [
    DescriptionAttribute("Update Display"),
    TemplatePart(Name="PART_DetailsActionButton", Type=typeof(Button)),
    TemplatePart(Name="PART_CloseButton", Type=typeof(Button))
    ]
    public class UpdateDetailsDisplay : UpdateDisplay
    {
        public static readonly DependencyProperty ShowCloseButtonProperty;
        public static readonly DependencyProperty SecondaryForegroundProperty;

        static UpdateDetailsDisplay()
        {
            // Defaults are fixed once here; the brush default is the system menu highlight brush
            // as read when the type is first used.
            ShowCloseButtonProperty = DependencyProperty.Register("ShowCloseButton",
                typeof(Boolean), typeof(UpdateDetailsDisplay), new UIPropertyMetadata(false));

            SecondaryForegroundProperty = DependencyProperty.Register("SecondaryForeground",
                typeof(Brush), typeof(UpdateDetailsDisplay), new UIPropertyMetadata(SystemColors.MenuHighlightBrush));

            CloseRequestedEvent = EventManager.RegisterRoutedEvent(
                "CloseRequested",
                RoutingStrategy.Bubble,
                typeof(RoutedEventHandler),
                typeof(UpdateDetailsDisplay));

            // Override default style key
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(
                typeof(UpdateDetailsDisplay),
                new FrameworkPropertyMetadata(typeof(UpdateDetailsDisplay)));

            // The same event as the base's: a second one here would leave handlers added before on UpdateDisplays unraised.
            UpdateDisplay.UpdateReadyEvent =
                UpdateDisplay.UpdateReadyEvent.AddOwner(typeof(UpdateDetailsDisplay));
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // A template that lacks either part is tolerated: the lookup yields null and that
            // button just gets no handler.
            detailsActionButton = Template.FindName("PART_DetailsActionButton", this) as Button;

            if (detailsActionButton != null)
            {
                detailsActionButton.Click += new RoutedEventHandler(OnActionButtonClick);
            }

            closeButton = Template.FindName("PART_CloseButton", this) as Button;
            if (closeButton == null)
                return;

            closeButton.Click += new RoutedEventHandler(CloseButton_Click);
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            OnCloseRequested();
        }

        public bool ShowCloseButton
        {
            get { return (bool)GetValue(ShowCloseButtonProperty); }
            set { SetValue(ShowCloseButtonProperty, value); }
        }

        public Brush SecondaryForeground
        {
            get { return (Brush)GetValue(SecondaryForegroundProperty); }
            set { SetValue(SecondaryForegroundProperty, value); }
        }

        /// <summary>
        /// Handlers are stored through the routed event system rather than a delegate field, so
        /// they also receive the event when it bubbles up from a descendant UpdateDetailsDisplay.
        /// </summary>
        public event RoutedEventHandler CloseRequested
        {
            add { AddHandler(CloseRequestedEvent, value); }
            remove { RemoveHandler(CloseRequestedEvent, value); }
        }

        /// <summary>
        /// Assigned only in the static constructor, before any instance exists.
        /// </summary>
        public static RoutedEvent CloseRequestedEvent;

        /// <summary>
        /// Subclasses may override this to change or suppress the raise; the args name this event,
        /// and the source becomes this control.
        /// </summary>
        protected virtual void OnCloseRequested()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(UpdateDetailsDisplay.CloseRequestedEvent);
            RaiseEvent(newEventArgs);
        }
    }
}
