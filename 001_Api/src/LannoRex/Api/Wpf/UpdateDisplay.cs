using System;
using System.Windows;
using System.Windows.Media;
using LannoRex.Api;
using System.Windows.Controls;
using System.ComponentModel;
using System.Threading;
using System.Windows.Input;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Threading;
using System.Reflection;

namespace LannoRex.Api.Wpf
{
	/// <summary>
	/// Update Display can be used as an UI Control to display and start update Updating process.
	/// </summary>
	[Description("Update Display")]
	[TemplatePart(Name = "PART_ContextMenuOpenDetails", Type = typeof(MenuItem))]
	[TemplatePart(Name = "PART_ContextMenuAction", Type = typeof(MenuItem))]
	[TemplatePart(Name = "PART_DetailsActionButton", Type = typeof(Button))]
	[TemplatePart(Name = "PART_CloseButton", Type = typeof(Button))]
	[TemplatePart(Name = "PART_ClickButton", Type = typeof(Button))]
	public class UpdateDisplay
		: Control, IUpdateApplication
	{
		#region Fields

		private UpdateViewModel _viewModel;
		private Button _clickButton;
		internal Button closeButton;
		internal Button detailsActionButton;
		private MenuItem _contextMenuAction;
		private MenuItem _contextMenuOpenDetails;
		private bool _isInitializing;
		private bool _autoCheckTriggered;
		private object _recheckTimerTag;
		private DispatcherTimer _recheckTimer;
		private object _autoHideTimerTag;
		private DispatcherTimer _autoHideTimer;
		private DateTime? _autoHideStartTime;
		private bool _resetTimeRemaining;
		private DateTime _resetTimeRemainingTime;
		private long _resetTimeRemainingBytes;
		private EventHandler _stateChanged;

		public static readonly DependencyProperty ApplicationIdProperty;
		public static readonly DependencyProperty PublicKeyTokenProperty;
		public static readonly DependencyProperty UpdateLocationProperty;
		public static readonly DependencyProperty UseHostAssemblyVersionProperty;
		public static readonly DependencyProperty EnableAutoChainingProperty;
		public static readonly DependencyProperty EnableTestUpdatesProperty;
		private static readonly DependencyPropertyKey AutoHidePropertyKey;
		public static readonly DependencyProperty AutoHideProperty;
		public static readonly DependencyProperty VersionProperty;
		public static readonly DependencyProperty ControlledRolloutEnabledProperty;
		public static readonly DependencyProperty ControlledRolloutHoursProperty;
		public static readonly DependencyProperty DisableControllerIpcProperty;
		public static readonly DependencyProperty ElevationTypeProperty;
		public static readonly DependencyProperty PreferredDownloadPathProperty;
		public static readonly DependencyProperty UpdateLocationDomainProperty;
		public static readonly DependencyProperty UpdateLocationPasswordProperty;
		public static readonly DependencyProperty UpdateLocationUserNameProperty;
		public static readonly DependencyProperty ApplicationNameProperty;
		public static readonly DependencyProperty AutoStartProperty;
		public static readonly DependencyProperty ClickActionProperty;
		public static readonly DependencyProperty DisplayModeProperty;
		public static readonly DependencyProperty ToolTipTextProperty;
		public static readonly DependencyProperty CurrentUpdateProperty;
		public static readonly DependencyProperty BytesDownloadedProperty;
		public static readonly DependencyProperty DownloadProgressIsNondeterministicProperty;
		public static readonly DependencyProperty PercentDownloadedProperty;
		public static readonly DependencyProperty TotalBytesProperty;
		public static readonly DependencyProperty EstimatedDownloadTimeRemainingProperty;
		public static readonly DependencyProperty ErrorProperty;
		public static readonly DependencyProperty UpdateStateProperty;
		public static readonly DependencyProperty IsDetailsOpenProperty;
		public static readonly DependencyProperty InitialSharedPropertiesProperty;
		public static readonly DependencyProperty ApplyUpdateOptionsProperty;
		public static readonly DependencyProperty ReadyToApplyImageLargeProperty;
		private static readonly DependencyPropertyKey IsReadyToApplyImageLargePresentPropertyKey;
		public static readonly DependencyProperty IsReadyToApplyImageLargePresentProperty;
		public static readonly DependencyProperty ReadyToApplyImageSmallProperty;
		private static readonly DependencyPropertyKey IsReadyToApplyImageSmallPresentPropertyKey;
		public static readonly DependencyProperty IsReadyToApplyImageSmallPresentProperty;
		public static readonly DependencyProperty ReadyToApplyCustomTextProperty;
		public static readonly DependencyProperty NoUpdateImageLargeProperty;
		private static readonly DependencyPropertyKey IsNoUpdateImageLargePresentPropertyKey;
		private static readonly DependencyProperty IsNoUpdateImageLargePresentProperty;
		public static readonly DependencyProperty NoUpdateImageSmallProperty;
		private static readonly DependencyPropertyKey IsNoUpdateImageSmallPresentPropertyKey;
		public static readonly DependencyProperty IsNoUpdateImageSmallPresentProperty;
		public static readonly DependencyProperty NoUpdateCustomTextProperty;
		public static readonly DependencyProperty NoUpdateDisplayTextProperty;
		private static readonly DependencyPropertyKey NoUpdateDisplayHtmlPropertyKey;
		public static readonly DependencyProperty NoUpdateDisplayHtmlProperty;
		public static readonly DependencyProperty SummaryCustomTextProperty;
		public static readonly DependencyProperty SummaryCustomHtmlProperty;
		public static readonly DependencyProperty RecheckDelayMinutesProperty;
		public static readonly DependencyProperty AutoHideDelaySecondsProperty;
		public static readonly DependencyProperty ShowUpdateSummaryProperty;

		#endregion // Fields


		#region Static Constructor

		static UpdateDisplay()
		{
			ApplicationIdProperty = DependencyProperty.Register("ApplicationId", typeof(Guid), typeof(UpdateDisplay),
				new UIPropertyMetadata(Guid.Empty, OnApplicationIdPropertyChanged));
			
			PublicKeyTokenProperty = DependencyProperty.Register("PublicKeyToken", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty, OnPublicKeyTokenPropertyChanged));

			UpdateLocationProperty = DependencyProperty.Register("UpdateLocation", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty, OnUpdateLocationPropertyChanged));

			UseHostAssemblyVersionProperty = DependencyProperty.Register("UseHostAssemblyVersion", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false, OnUseHostAssemblyVersionPropertyChanged));

			EnableAutoChainingProperty = DependencyProperty.Register("EnableAutoChaining", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false, OnEnableAutoChainingPropertyChanged));
			
			EnableTestUpdatesProperty = DependencyProperty.Register("EnableTestUpdates", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false, OnEnableTestUpdatesPropertyChanged));

			AutoHidePropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 61662), typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false));

			AutoHideProperty = AutoHidePropertyKey.DependencyProperty;
			
			VersionProperty = DependencyProperty.Register("Version", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata("0.0.0.0", OnVersionPropertyChanged, CoerceVersion));
			
			ControlledRolloutEnabledProperty = DependencyProperty.Register("ControlledRolloutEnabled", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false, OnControlledRolloutEnabledPropertyChanged));

			ControlledRolloutHoursProperty = DependencyProperty.Register("ControlledRolloutHours", typeof(int), typeof(UpdateDisplay),
				new UIPropertyMetadata(24, OnControlledRolloutHoursPropertyChanged));

			DisableControllerIpcProperty = DependencyProperty.Register("DisableControllerIpc", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false, OnDisableControllerIpcPropertyChanged));

			ElevationTypeProperty = DependencyProperty.Register("ElevationType", typeof(UpdateElevationType), typeof(UpdateDisplay),
				new UIPropertyMetadata(UpdateElevationType.None, OnElevationTypePropertyChanged));

			PreferredDownloadPathProperty = DependencyProperty.Register("PreferredDownloadPath", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty, OnPreferredDownloadPathPropertyChanged));

			UpdateLocationDomainProperty = DependencyProperty.Register("UpdateLocationDomain", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty, OnUpdateLocationDomainPropertyChanged));

			UpdateLocationPasswordProperty = DependencyProperty.Register("UpdateLocationPassword", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty, OnUpdateLocationPasswordPropertyChanged));

			UpdateLocationUserNameProperty = DependencyProperty.Register("UpdateLocationUserName", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty, OnUpdateLocationUserNamePropertyChanged));

			ApplicationNameProperty = DependencyProperty.Register("ApplicationName", typeof(string), typeof(UpdateDisplay));

			AutoStartProperty = DependencyProperty.Register("AutoStart", typeof(bool), typeof(UpdateDisplay),
				new PropertyMetadata(true));

			ClickActionProperty = DependencyProperty.Register("ClickAction", typeof(UpdateControlClickAction), typeof(UpdateDisplay),
				new PropertyMetadata(UpdateControlClickAction.Update));
			
			DisplayModeProperty = DependencyProperty.Register("DisplayMode", typeof(ControllerDisplayMode), typeof(UpdateDisplay),
				new PropertyMetadata(ControllerDisplayMode.ImageAndLongText));

			ToolTipTextProperty = DependencyProperty.Register("ToolTipText", typeof(string), typeof(UpdateDisplay));

			CurrentUpdateProperty = DependencyProperty.Register("CurrentUpdate", typeof(UpdateInformation), typeof(UpdateDisplay));

			BytesDownloadedProperty = DependencyProperty.Register("BytesDownloaded", typeof(long), typeof(UpdateDisplay));

			DownloadProgressIsNondeterministicProperty = DependencyProperty.Register("DownloadProgressIsNondeterministic", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(true));

			PercentDownloadedProperty = DependencyProperty.Register("PercentDownloaded", typeof(double), typeof(UpdateDisplay));

			TotalBytesProperty = DependencyProperty.Register("TotalBytes", typeof(long), typeof(UpdateDisplay),
				new UIPropertyMetadata(0L));

			EstimatedDownloadTimeRemainingProperty = DependencyProperty.Register("EstimatedDownloadTimeRemaining", typeof(TimeSpan), typeof(UpdateDisplay));

			ErrorProperty = DependencyProperty.Register("Error", typeof(Exception), typeof(UpdateDisplay));			
			
			UpdateStateProperty = DependencyProperty.Register("UpdateState", typeof(UpdateState), typeof(UpdateDisplay),
				new UIPropertyMetadata(OnUpdateStatePropertyChanged));

			IsDetailsOpenProperty = DependencyProperty.Register("IsDetailsOpen", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false));

			InitialSharedPropertiesProperty = DependencyProperty.Register("InitialSharedProperties", typeof(IDictionary), typeof(UpdateDisplay),
				new UIPropertyMetadata(new Hashtable()));

			ApplyUpdateOptionsProperty = DependencyProperty.Register("ApplyUpdateOptions", typeof(ApplyUpdateOptions), typeof(UpdateDisplay),
				new UIPropertyMetadata(LannoRex.Api.ApplyUpdateOptions.None));

			ReadyToApplyImageLargeProperty = DependencyProperty.Register("ReadyToApplyImageLarge", typeof(ImageSource), typeof(UpdateDisplay),
				new UIPropertyMetadata(null, OnReadyToApplyImageLargeChanged));

			IsReadyToApplyImageLargePresentPropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 62087), typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata());

			IsReadyToApplyImageLargePresentProperty = IsReadyToApplyImageLargePresentPropertyKey.DependencyProperty;

			ReadyToApplyImageSmallProperty = DependencyProperty.Register("ReadyToApplyImageSmall", typeof(ImageSource), typeof(UpdateDisplay),
				new UIPropertyMetadata(null, OnReadyToApplyImageSmallChanged));

			IsReadyToApplyImageSmallPresentPropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 62504), typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false));

			IsReadyToApplyImageSmallPresentProperty = IsReadyToApplyImageSmallPresentPropertyKey.DependencyProperty;

			ReadyToApplyCustomTextProperty = DependencyProperty.Register("ReadyToApplyCustomText", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty));

			NoUpdateImageLargeProperty = DependencyProperty.Register("NoUpdateImageLarge", typeof(ImageSource), typeof(UpdateDisplay),
				new UIPropertyMetadata(null, OnNoUpdateImageLargeChanged));

			IsNoUpdateImageLargePresentPropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 61030), typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false));

			IsNoUpdateImageLargePresentProperty = IsNoUpdateImageLargePresentPropertyKey.DependencyProperty;

			NoUpdateImageSmallProperty = DependencyProperty.Register("NoUpdateImageSmall", typeof(ImageSource), typeof(UpdateDisplay),
				new UIPropertyMetadata(null, OnNoUpdateImageSmallChanged));

			IsNoUpdateImageSmallPresentPropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 58918), typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(false));

			IsNoUpdateImageSmallPresentProperty = IsNoUpdateImageSmallPresentPropertyKey.DependencyProperty;

			NoUpdateCustomTextProperty = DependencyProperty.Register("NoUpdateCustomText", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty));

			NoUpdateDisplayTextProperty = DependencyProperty.Register("NoUpdateDisplayText", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty));

			NoUpdateDisplayHtmlPropertyKey = DependencyProperty.RegisterReadOnly(ResourceStrings.GetString("", 61778), typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty));

			NoUpdateDisplayHtmlProperty = NoUpdateDisplayHtmlPropertyKey.DependencyProperty;

			SummaryCustomTextProperty = DependencyProperty.Register("SummaryCustomText", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty));

			SummaryCustomHtmlProperty = DependencyProperty.Register("SummaryCustomHtml", typeof(string), typeof(UpdateDisplay),
				new UIPropertyMetadata(string.Empty));

			RecheckDelayMinutesProperty = DependencyProperty.Register("RecheckDelayMinutes", typeof(int), typeof(UpdateDisplay),
				new UIPropertyMetadata(0, OnRecheckDelayMinutesChanged), ValidateRecheckDelayMinutes);

			AutoHideDelaySecondsProperty = DependencyProperty.Register("AutoHideDelaySeconds", typeof(int), typeof(UpdateDisplay),
				new UIPropertyMetadata(0, OnAutoHideDelaySecondsChanged), ValidateAutoHideDelaySeconds);

			ShowUpdateSummaryProperty = DependencyProperty.Register("ShowUpdateSummary", typeof(bool), typeof(UpdateDisplay),
				new UIPropertyMetadata(true, OnShowUpdateSummaryChanged));

			UpdateReadyEvent = EventManager.RegisterRoutedEvent("UpdateReady", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UpdateDisplay));
			
			DefaultStyleKeyProperty.OverrideMetadata(typeof(UpdateDisplay), new FrameworkPropertyMetadata(typeof(UpdateDisplay)));
		}

		#endregion


		#region Constructor

		/// <summary>
		/// Creates the update control
		/// </summary>
		public UpdateDisplay()
		{
			_viewModel = new UpdateViewModel();
			_viewModel.Controller = new UpdateController();
			_viewModel.PropertyChanged += Controller_PropertyChanged;

			UpdateState = (UpdateState)_viewModel.State;
			Error = _viewModel.LastError;
			CurrentUpdate = _viewModel.CurrentUpdate;
			BytesDownloaded = _viewModel.DownloadedBytes;
		}
		#endregion // Constructor


		#region Overrides

		/// <summary>
		/// Called when move occurs
		/// </summary>
		/// <param name="e">Event args</param>
		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);

			this.ResetAutoHideCountdown();
		}

		/// <summary>
		/// Starts the initialization of the control
		/// </summary>
		public override void BeginInit()
		{
			base.BeginInit();

			_isInitializing = true;
		}

		/// <summary>
		/// Ends the initialization of the control and triggers the first update check
		/// </summary>
		public override void EndInit()
		{
			_isInitializing = false;

			RefreshLanguageDependentValues();
			TriggerUpdateCheck();

			base.EndInit();
		}

		/// <summary>
		/// Wires up the template parts
		/// </summary>
		public override void OnApplyTemplate()
		{
			base.OnApplyTemplate();

			_clickButton = this.Template.FindName(ResourceStrings.GetString("", 61843), this) as Button;
			if (_clickButton != null)
			{
				_clickButton.Click += OnClickButtonClick;
			}

			closeButton = this.Template.FindName(ResourceStrings.GetString("", 61515), this) as Button;
			if (closeButton != null)
			{
				closeButton.Click += OnCloseButtonClick;
			}

			detailsActionButton = this.Template.FindName(ResourceStrings.GetString("", 61568), this) as Button;
			if (detailsActionButton != null)
			{
				detailsActionButton.Click += OnActionButtonClick;
			}

			_contextMenuAction = this.Template.FindName(ResourceStrings.GetString("", 61058), this) as MenuItem;
			if (_contextMenuAction != null)
			{
				_contextMenuAction.Click += OnActionButtonClick;
			}

			_contextMenuOpenDetails = this.Template.FindName(ResourceStrings.GetString("", 57655), this) as MenuItem;
			if (_contextMenuOpenDetails != null)
			{
				_contextMenuOpenDetails.Click += OnContextMenuOpenDetailsClick;
			}
		}

		#endregion


		#region Properties
		
		/// <summary>
		/// Determines the UpdateController of this control
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public UpdateController UpdateController
		{
			get
			{
				return this._viewModel.Controller;
			}
			set
			{
				if (this._viewModel.Controller != value
					&& value != null)
				{
					this._viewModel.Controller = value;
				}
			}
		}
		
		/// <summary>
		/// Determines the unique identifier for the application
		/// </summary>
		[TypeConverter(typeof(GuidConverter))]
		public Guid ApplicationId
		{
			get
			{
				return (Guid)this.GetValue(ApplicationIdProperty);
			}
			set
			{
				this.SetValue(ApplicationIdProperty, value);
			}
		}
		
		private static void OnApplicationIdPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController.ApplicationId != (Guid)e.NewValue)
				{
					control.UpdateController.ApplicationId = (Guid)e.NewValue;
				}
			}
		}
		
		/// <summary>
		/// Determines the public key token for the application
		/// </summary>
		public string PublicKeyToken
		{
			get
			{
				return (string)this.GetValue(PublicKeyTokenProperty);
			}
			set
			{
				this.SetValue(PublicKeyTokenProperty, value);
			}
		}
		
		private static void OnPublicKeyTokenPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController.PublicKeyToken != (string)e.NewValue)
				{
					control.UpdateController.PublicKeyToken = (string)e.NewValue;
				}
			}
		}
		
		/// <summary>
		/// Determines the location of the updates
		/// </summary>
		public string UpdateLocation
		{
			get
			{
				return (string)this.GetValue(UpdateLocationProperty);
			}
			set
			{
				this.SetValue(UpdateLocationProperty, value);
			}
		}
		
		private static void OnUpdateLocationPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController.UpdateLocation != (string)e.NewValue)
				{
					control.UpdateController.UpdateLocation = (string)e.NewValue;
				}
			}
		}
		
		/// <summary>
		/// Determines if the version of the host assembly is used by the UpdateController
		/// </summary>
		public bool UseHostAssemblyVersion
		{
			get
			{
				return (bool)this.GetValue(UseHostAssemblyVersionProperty);
			}
			set
			{
				this.SetValue(UseHostAssemblyVersionProperty, value);
			}
		}
		
		private static void OnUseHostAssemblyVersionPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController != null
					&& control.UpdateController.UseHostAssemblyVersion != (bool)e.NewValue)
				{
					control.UpdateController.UseHostAssemblyVersion = (bool)e.NewValue;

					control.CoerceValue(UpdateDisplay.VersionProperty);
				}
			}
		}

		/// <summary>
		/// Determines if the UpdateController should automatically chain multiple updates
		/// </summary>
		public bool EnableAutoChaining
		{
			get
			{
				return (bool)this.GetValue(EnableAutoChainingProperty);
			}
			set
			{
				this.SetValue(EnableAutoChainingProperty, value);
			}
		}
		
		private static void OnEnableAutoChainingPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController != null)
				{
					control.UpdateController.EnableAutoChaining = (bool)e.NewValue;
				}
			}
		}

		/// <summary>
		/// Allows or disallows the checking for or downloading of Test updates
		/// </summary>
		/// <seealso cref="UpdateController.EnableTestUpdates" />
		[LocalizedCategory("Category_UpdateSettings"), LocalizedDescription("Description_EnableTestUpdates"), DefaultValue(false)]
		public bool EnableTestUpdates
		{
			get
			{
				return (bool)this.GetValue(EnableTestUpdatesProperty);
			}
			set
			{
				this.SetValue(EnableTestUpdatesProperty, value);
			}
		}

		private static void OnEnableTestUpdatesPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController != null)
				{
					control.UpdateController.EnableTestUpdates = (bool)e.NewValue;
				}
			}
		}

		/// <summary>
		/// Indicates if the display can be black out automatically after the delay elapsed. Set AutoHideDelaySeconds to 0 to disable auto hiding.
		/// </summary>
		/// <seealso cref="AutoHideDelaySeconds"/>
		[Browsable(false)]
		public bool AutoHide
		{
			get
			{
				return (bool)this.GetValue(AutoHideProperty);
			}
			private set
			{
				this.SetValue(AutoHidePropertyKey, value);
			}
		}

		/// <summary>
		/// Determines the version of the UpdateDisplay
		/// </summary>
		/// <seealso cref="UpdateDisplay.UseHostAssemblyVersion" />
		public string Version
		{
			get
			{
				return (string)this.GetValue(VersionProperty);
			}
			set
			{
				this.SetValue(VersionProperty, value);
			}
		}
		
		private static void OnVersionPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UseHostAssemblyVersion)
				{
					return;
				}

				System.Version version = new Version();

				try
				{
					version = new Version(e.NewValue.ToString());

				}
				catch (Exception)
				{
					//invalid versioning, don't set it.
					control.Version = version.ToString();

					return;
				}

				control.UpdateController.Version = version;
			}
		}

		private static object CoerceVersion(DependencyObject sender, object value)
		{
			UpdateDisplay control = sender as UpdateDisplay;
			
			if(control.UseHostAssemblyVersion)
			{
				bool isInDesignMode = DesignerProperties.GetIsInDesignMode(control);
				
				if (isInDesignMode)
				{
					return "0.0.0.0";
				}
				else
				{
					Assembly entryAssembly = Assembly.GetEntryAssembly();

					if (entryAssembly != null)
					{
						return entryAssembly.GetName().Version.ToString();
					}

					return "0.0.0.0";
				}
			}

			return value;
		}

		/// <summary>
		/// Indicates if controlled rollout is enabled
		/// </summary>
		/// <seealso cref="UpdateController.ControlledRolloutEnabled"/>
		public bool ControlledRolloutEnabled
		{
			get
			{
				return (bool)this.GetValue(ControlledRolloutEnabledProperty);
			}
			set
			{
				this.SetValue(ControlledRolloutEnabledProperty, value);
			}
		}
		
		private static void OnControlledRolloutEnabledPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController.ControlledRolloutEnabled != (bool)e.NewValue)
				{
					control.UpdateController.ControlledRolloutEnabled = (bool)e.NewValue;
				}
			}
		}

		/// <summary>
		/// Determines the number of hours used with controlled rollout
		/// </summary>
		/// <remarks>
		/// <para class="note"><b>Note: </b>The property value must be greater than 0</para>
		/// </remarks>
		/// <seealso cref="UpdateController.ControlledRolloutHours"/>
		public int ControlledRolloutHours
		{
			get
			{
				return (int)this.GetValue(ControlledRolloutHoursProperty);
			}
			set
			{
				this.SetValue(ControlledRolloutHoursProperty, value);
			}
		}

		private static void OnControlledRolloutHoursPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if ((int)e.NewValue <= 0)
				{
					control.ControlledRolloutHours = (int)e.OldValue;
					return;
				}

				if (control.UpdateController.ControlledRolloutHours != (int)e.NewValue)
				{
					control.UpdateController.ControlledRolloutHours = (int)e.NewValue;
				}
			}
		}

		/// <summary>
		/// Indicates if the controller should disable IPC communication with the controller
		/// </summary>
		/// <value>Default is false</value>
		/// <seealso cref="UpdateController.DisableControllerIpc"/>
		public bool DisableControllerIpc
		{
			get
			{
				return (bool)this.GetValue(DisableControllerIpcProperty);
			}
			set
			{
				this.SetValue(DisableControllerIpcProperty, value);
			}
		}
		
		private static void OnDisableControllerIpcPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController.DisableControllerIpc != (bool)e.NewValue)
				{
					control.UpdateController.DisableControllerIpc = (bool)e.NewValue;
				}
			}
		}
		
		/// <summary>
		/// Determines the process elevation used when a core update occurs
		/// </summary>
		/// <seealso cref="UpdateController.ElevationType"/>
		public UpdateElevationType ElevationType
		{
			get
			{
				return (UpdateElevationType)this.GetValue(ElevationTypeProperty);
			}
			set
			{
				this.SetValue(ElevationTypeProperty, value);
			}
		}
		
		private static void OnElevationTypePropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				if (control.UpdateController.ElevationType != (UpdateElevationType)e.NewValue)
				{
					control.UpdateController.ElevationType = (UpdateElevationType)e.NewValue;
				}
			}
		}
		
		/// <summary>
		/// Determines the preferred path to download the update package to
		/// </summary>
		public string PreferredDownloadPath
		{
			get
			{
				return (string)this.GetValue(PreferredDownloadPathProperty);
			}
			set
			{
				this.SetValue(PreferredDownloadPathProperty, value);
			}
		}
		
		private static void OnPreferredDownloadPathPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null)
			{
				control.UpdateController.PreferredDownloadPath = e.NewValue as string;
			}
		}
		
		/// <summary>
		/// Determines the domain of the update server 
		/// </summary>
		public string UpdateLocationDomain
		{
			get
			{
				return (string)this.GetValue(UpdateLocationDomainProperty);
			}
			set
			{
				this.SetValue(UpdateLocationDomainProperty, value);
			}
		}
		
		private static void OnUpdateLocationDomainPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				control.UpdateController.UpdateLocationDomain = (string)e.NewValue;
			}
		}
		
		/// <summary>
		/// Determines the password of the update server
		/// </summary>
		public string UpdateLocationPassword
		{
			get
			{
				return (string)this.GetValue(UpdateLocationPasswordProperty);
			}
			set
			{
				this.SetValue(UpdateLocationPasswordProperty, value);
			}
		}
		
		private static void OnUpdateLocationPasswordPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				control.UpdateController.UpdateLocationPassword = (string)e.NewValue;
			}
		}

		/// <summary>
		/// Determines the user name of the update server
		/// </summary>
		public string UpdateLocationUserName
		{
			get
			{
				return (string)this.GetValue(UpdateLocationUserNameProperty);
			}
			set
			{
				this.SetValue(UpdateLocationUserNameProperty, value);
			}
		}
		
		private static void OnUpdateLocationUserNamePropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = sender as UpdateDisplay;

			if (control != null
				&& e.NewValue != null)
			{
				control.UpdateController.UpdateLocationUserName = (string)e.NewValue;
			}
		}

		/// <summary>
		/// Determines the friendly name of application to be updated
		/// </summary>
		public string ApplicationName
		{
			get
			{
				return (string)this.GetValue(ApplicationNameProperty);
			}
			set
			{
				this.SetValue(ApplicationNameProperty, value);
			}
		}

		/// <summary>
		/// Determines if the Update Check mechanism is Automatically started
		/// </summary>
		public bool AutoStart
		{
			get
			{
				return (bool)this.GetValue(AutoStartProperty);
			}
			set
			{
				this.SetValue(AutoStartProperty, value);
			}
		}

		/// <summary>
		/// Gets/Sets the Click Action of the Control
		/// </summary>
		public UpdateControlClickAction ClickAction
		{
			get
			{
				return (UpdateControlClickAction)this.GetValue(ClickActionProperty);
			}
			set
			{
				this.SetValue(ClickActionProperty, value);
			}
		}
		
		/// <summary>
		/// Determines the display mode
		/// </summary>
		/// <seealso cref="UpdateController.DisplayMode"/>
		public ControllerDisplayMode DisplayMode
		{
			get
			{
				return (ControllerDisplayMode)this.GetValue(DisplayModeProperty);
			}
			set
			{
				this.SetValue(DisplayModeProperty, value);
			}
		}

		/// <summary>
		/// Determines the tooltip text
		/// </summary>
		/// <seealso cref="DisplayMode"/>
		public string ToolTipText
		{
			get
			{
				return (string)this.GetValue(ToolTipTextProperty);
			}
			set
			{
				this.SetValue(ToolTipTextProperty, value);
			}
		}

		/// <summary>
		/// Refreshes the language dependant values
		/// </summary>
		private void RefreshLanguageDependentValues()
		{
			string summary = StatusButton.BuildStatusText(this._viewModel, false, this.ReadyToApplyCustomText, this.NoUpdateCustomText);

			string detail = null;

			if (this.ClickAction == UpdateControlClickAction.Update)
			{
				if (this._viewModel.Controller != null
					&& !this._viewModel.Controller.IsBusy)
				{
					if (this._viewModel.State == UpdateState2.Idle)
					{
						detail = LannoRex.Api.Properties.Resources.Description_StartUpdateToolTip;
					}
					else if (this._viewModel.State == UpdateState2.ReadyToApply)
					{
						detail = LannoRex.Api.Properties.Resources.Description_ApplyUpdateToolTip;
					}
					else if (this._viewModel.LastError != null)
					{
						detail = LannoRex.Api.Properties.Resources.Description_StartUpdateToolTip;
					}
				}
			}
			else if (this.ClickAction == UpdateControlClickAction.ShowDetailsForm)
			{
				detail = LannoRex.Api.Properties.Resources.Description_ShowDetails;
			}

			if (String.IsNullOrEmpty(detail))
			{
				this.ToolTipText = summary;
			}
			else
			{
				this.ToolTipText = summary + System.Environment.NewLine + detail;
			}
		}

		/// <summary>
		/// Determines the current update (if any)
		/// </summary>
		public UpdateInformation CurrentUpdate
		{
			get
			{
				return (UpdateInformation)this.GetValue(CurrentUpdateProperty);
			}
			set
			{
				this.SetValue(CurrentUpdateProperty, value);
			}
		}
		
		/// <summary>
		/// Determines how much of the current update has be downloaded
		/// </summary>
		[Browsable(false)]
		public long BytesDownloaded
		{
			get
			{
				return (long)this.GetValue(BytesDownloadedProperty);
			}
			private set
			{
				this.SetValue(BytesDownloadedProperty, value);
			}
		}
		
		/// <summary>
		/// Indicates if the bar to show the update progress is non-deterministic
		/// </summary>
		/// <seealso cref="UpdateDisplay.BytesDownloaded"/>
		/// <seealso cref="UpdateDisplay.TotalBytes"/>
		/// <seealso cref="UpdateDisplay.PercentDownloaded"/>
		/// <seealso cref="UpdateDisplay.EstimatedDownloadTimeRemaining"/>
		[Browsable(false)]
		public bool DownloadProgressIsNondeterministic
		{
			get
			{
				return (bool)this.GetValue(DownloadProgressIsNondeterministicProperty);
			}
			private set
			{
				this.SetValue(DownloadProgressIsNondeterministicProperty, value);
			}
		}
		
		/// <summary>
		/// Determines the percentage of the current update that has been downloaded
		/// </summary>
		/// <seealso cref="UpdateDisplay.BytesDownloaded"/>
		/// <seealso cref="UpdateDisplay.DownloadProgressIsNondeterministic"/>
		/// <seealso cref="UpdateDisplay.EstimatedDownloadTimeRemaining"/>
		/// <seealso cref="UpdateDisplay.TotalBytes"/>
		public double PercentDownloaded
		{
			get
			{
				return (double)this.GetValue(PercentDownloadedProperty);
			}
			private set
			{
				this.SetValue(PercentDownloadedProperty, value);
			}
		}
		
		/// <summary>
		/// Determines the size (in bytes) of the current update's PackageLocation
		/// </summary>
		/// <seealso cref="UpdateDisplay.BytesDownloaded"/>
		/// <seealso cref="UpdateDisplay.DownloadProgressIsNondeterministic"/>
		/// <seealso cref="UpdateDisplay.EstimatedDownloadTimeRemaining"/>
		/// <seealso cref="UpdateDisplay.PercentDownloaded"/>
		public long TotalBytes
		{
			get
			{
				return (long)this.GetValue(TotalBytesProperty);
			}
			set
			{
				this.SetValue(TotalBytesProperty, value);
			}
		}

		/// <summary>
		/// Determines the estimated time until the download is complete
		/// </summary>
		[Browsable(false)]
		public TimeSpan EstimatedDownloadTimeRemaining
		{
			get
			{
				return (TimeSpan)this.GetValue(EstimatedDownloadTimeRemainingProperty);
			}
			private set
			{
				this.SetValue(EstimatedDownloadTimeRemainingProperty, value);
			}
		}

		/// <summary>
		/// Gets the error that occurred during performing the update check
		/// </summary>
		public Exception Error
		{
			get
			{
				return (Exception)this.GetValue(ErrorProperty);
			}
			private set
			{
				this.SetValue(ErrorProperty, value);
			}
		}

		/// <summary>
		/// Determines the current state of the controller
		/// </summary>
		public UpdateState UpdateState
		{
			get
			{
				return (UpdateState)this.GetValue(UpdateStateProperty);
			}
			set
			{
				this.SetValue(UpdateStateProperty, value);
			}
		}
		
		private static void OnUpdateStatePropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			if ((UpdateState)e.NewValue == LannoRex.Api.Wpf.UpdateState.Downloading)
			{
				((UpdateDisplay)sender)._resetTimeRemaining = true;
			}
		}
		
		/// <summary>
		/// Determines the details of an update is expanded
		/// </summary>
		/// <value>Default is 'false'</value>
		[Browsable(false)]
		public bool IsDetailsOpen
		{
			get
			{
				return (bool)this.GetValue(IsDetailsOpenProperty);
			}
			set
			{
				this.SetValue(IsDetailsOpenProperty, value);
			}
		}

		/// <summary>
		/// Provides a dictionary of property/values that will be available via the SharedProperties
		/// </summary>
		public IDictionary InitialSharedProperties
		{
			get
			{
				return (IDictionary)this.GetValue(InitialSharedPropertiesProperty);
			}
		}

		/// <summary>
		/// Gets/sets a value that determines the apply behavior.
		/// </summary>
		/// <value>Default is None.</value>
		/// <seealso cref="UpdateController.ApplyUpdate(ApplyUpdateOptions)"/>
		public ApplyUpdateOptions ApplyUpdateOptions
		{
			get
			{
				return (ApplyUpdateOptions)this.GetValue(ApplyUpdateOptionsProperty);
			}
			set
			{
				this.SetValue(ApplyUpdateOptionsProperty, value);
			}
		}

		#region ReadyToApply Images

		/// <summary>
		/// Gets the image that will be displayed when an update has been downloaded and is ready to apply.
		/// </summary>
		/// <remarks>
		///	<para class="note"><b>Note: </b>If a large image is not specified, the small image will be used (if available) for all display modes. This behavior
		/// also applies to images for the 'No Update' and 'Summary' displays.
		/// </para>
		/// </remarks>
		public ImageSource ReadyToApplyImageLarge
		{
			get
			{
				return (ImageSource)this.GetValue(ReadyToApplyImageLargeProperty);
			}
			set
			{
				this.SetValue(ReadyToApplyImageLargeProperty, value);
			}
		}

		private static void OnReadyToApplyImageLargeChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			((UpdateDisplay)sender).IsReadyToApplyImageLargePresent = e.NewValue != null;
		}

		/// <summary>
		/// Gets a value that indicates if a large ready to apply image has been set.
		/// </summary>
		[Browsable(false)]
		public bool IsReadyToApplyImageLargePresent
		{
			get
			{
				return (bool)this.GetValue(IsReadyToApplyImageLargePresentProperty);
			}
			private set
			{
				this.SetValue(IsReadyToApplyImageLargePresentPropertyKey, value);
			}
		}

		/// <summary>
		/// Gets the image that will be displayed when an update has been downloaded and is ready to apply.
		/// </summary>
		/// <remarks>
		/// <para class="note"><b>Note: </b>This image will be used during the 'Image And Custom Text' and 'Custom Text' display modes.
		/// If not set, the 'ReadyToApplyImageLarge' will be used instead.
		/// The same note from the 'ReadyToApplyImageLarge' also applies here.
		/// </para>
		/// </remarks>
		public ImageSource ReadyToApplyImageSmall
		{
			get
			{
				return (ImageSource)this.GetValue(ReadyToApplyImageSmallProperty);
			}
			set
			{
				this.SetValue(ReadyToApplyImageSmallProperty, value);
			}
		}

		private static void OnReadyToApplyImageSmallChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			((UpdateDisplay)sender).IsReadyToApplyImageSmallPresent = e.NewValue != null;
		}

		/// <summary>
		/// Gets a value that indicates if a small ready to apply image has been set.
		/// </summary>
		[Browsable(false)]
		public bool IsReadyToApplyImageSmallPresent
		{
			get
			{
				return (bool)this.GetValue(IsReadyToApplyImageSmallPresentProperty);
			}
			private set
			{
				this.SetValue(IsReadyToApplyImageSmallPresentPropertyKey, value);
			}
		}

		/// <summary>
		/// Gets/sets a custom piece of text that will be displayed instead of the default ready to apply text.
		/// </summary>
		/// <remarks>
		/// <para class="note"><b>Note: </b>This text will be used in the following display modes: 'Image And Summary Text', 'Long Text', 'Extended Long Text', and 'Summary Text'.
		/// </para>
		/// </remarks>
		public string ReadyToApplyCustomText
		{
			get
			{
				return (string)this.GetValue(ReadyToApplyCustomTextProperty);
			}
			set
			{
				this.SetValue(ReadyToApplyCustomTextProperty, value);
			}
		}
		#endregion // ReadyToApply Images

		#region No Update Images
		/// <summary>
		/// Gets the image that will be displayed when an no updates are available (or no update is found during a check).
		/// </summary>
		/// <remarks>
		/// <para class="note"><b>Note: </b>If a large image is not specified, the small image will be used (if available) for all display modes.
		/// The same note from the 'ReadyToApplyImageLarge' also applies here.
		/// </para>
		/// </remarks>
		public ImageSource NoUpdateImageLarge
		{
			get
			{
				return (ImageSource)this.GetValue(NoUpdateImageLargeProperty);
			}
			set
			{
				this.SetValue(NoUpdateImageLargeProperty, value);
			}
		}

		private static void OnNoUpdateImageLargeChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			((UpdateDisplay)sender).IsNoUpdateImageLargePresent = e.NewValue != null;
		}

		/// <summary>
		/// Gets a value that indicates if a large no update image has been set.
		/// </summary>
		[Browsable(false)]
		public bool IsNoUpdateImageLargePresent
		{
			get
			{
				return (bool)this.GetValue(IsNoUpdateImageLargePresentProperty);
			}
			private set
			{
				this.SetValue(IsNoUpdateImageLargePresentPropertyKey, value);
			}
		}

		/// <summary>
		/// Gets the image that will be displayed when an no updates are available (or no update is found during a check).
		/// </summary>
		/// <remarks>
		/// <para class="note"><b>Note: </b>This image will be used during the 'Image And Custom Text' and 'Custom Text' display modes.
		/// If not set, the 'NoUpdateImageLarge' will be used instead.
		/// The same note from the 'NoUpdateImageLarge' also applies here.
		/// </para>
		/// </remarks>
		public ImageSource NoUpdateImageSmall
		{
			get
			{
				return (ImageSource)this.GetValue(NoUpdateImageSmallProperty);
			}
			set
			{
				this.SetValue(NoUpdateImageSmallProperty, value);
			}
		}

		private static void OnNoUpdateImageSmallChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			((UpdateDisplay)sender).IsNoUpdateImageSmallPresent = e.NewValue != null;
		}

		/// <summary>
		/// Gets a value that indicates if a small no update image has been set.
		/// </summary>
		[Browsable(false)]
		public bool IsNoUpdateImageSmallPresent
		{
			get
			{
				return (bool)this.GetValue(IsNoUpdateImageSmallPresentProperty);
			}
			private set
			{
				this.SetValue(IsNoUpdateImageSmallPresentPropertyKey, value);
			}
		}

		/// <summary>
		/// Gets/sets a custom piece of text that will be displayed instead of the default no update text.
		/// </summary>
		/// <remarks>
		/// <para class="note"><b>Note: </b>This text will be used in the following display modes: 'Image And Summary Text', 'Long Text', 'Extended Long Text', and 'Summary Text'.
		/// </para>
		/// </remarks>
		/// <seealso cref="NoUpdateDisplayText"/>
		public string NoUpdateCustomText
		{
			get
			{
				return (string)this.GetValue(NoUpdateCustomTextProperty);
			}
			set
			{
				this.SetValue(NoUpdateCustomTextProperty, value);
			}
		}

		/// <summary>
		/// Determines the text that is displayed when no updates or available or no update is found (plain text)
		/// </summary>
		public string NoUpdateDisplayText
		{
			get
			{
				return (string)this.GetValue(NoUpdateDisplayTextProperty);
			}
			set
			{
				this.SetValue(NoUpdateDisplayTextProperty, value);
			}
		}
		
		/// <summary>
		/// Determines the text that is displayed when no updates or available or no update is found (html text)
		/// </summary>
		public string NoUpdateDisplayHtml
		{
			get
			{
				return (string)this.GetValue(NoUpdateDisplayHtmlProperty);
			}
			private set
			{
				this.SetValue(NoUpdateDisplayHtmlPropertyKey, value);
			}
		}
		#endregion // No Update Images

		#region Summary properties

		/// <summary>
		/// Gets/sets the text that is displayed in the Update Summary section.
		/// </summary>
		/// <seealso cref="ShowUpdateSummary"/>
		public string SummaryCustomText
		{
			get
			{
				return (string)this.GetValue(SummaryCustomTextProperty);
			}
			set
			{
				this.SetValue(SummaryCustomTextProperty, value);
			}
		}

		/// <summary>
		/// Gets/sets the html content that is displayed in the Update Summary section.
		/// </summary>
		/// <seealso cref="ShowUpdateSummary"/>
		public string SummaryCustomHtml
		{
			get
			{
				return (string)this.GetValue(SummaryCustomHtmlProperty);
			}
			set
			{
				this.SetValue(SummaryCustomHtmlProperty, value);
			}
		}
		#endregion // Summary properties

		#region Controller Behavior

		/// <summary>
		/// Determines the delay that is used before checking again for updates when no update was available
		/// </summary>
		public int RecheckDelayMinutes
		{
			get
			{
				return (int)this.GetValue(RecheckDelayMinutesProperty);
			}
			set
			{
				this.SetValue(RecheckDelayMinutesProperty, value);
			}
		}

		private static bool ValidateRecheckDelayMinutes(object value)
		{
			int delayMinutes = (int)value;

			return (delayMinutes >= 0 && delayMinutes < Int32.MaxValue);
		}

		private static void OnRecheckDelayMinutesChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = (UpdateDisplay)sender;
			int delayMinutes = (int)e.NewValue;

			// Stop the timer if delay is 0
			if (delayMinutes == 0)
			{
				if (control._recheckTimer != null)
					control.StopRecheckTimer();

				return;
			}

			if (control._recheckTimer == null)
			{
				// Create a tag to track this countdown - we can't access the 
				// timer in the Tick event to change its Interval.
				control._recheckTimerTag = new object();

				control._recheckTimer = new System.Windows.Threading.DispatcherTimer();
				control._recheckTimer.Tick += control.OnRecheckTimerTick;
				control._recheckTimer.Tag = control._recheckTimerTag;
			}
			else
			{
				// If we are in the middle of an recheck countdown, create a new tag
				// so that the old one won't trip the Tick event.
				control.ResetRecheckTimer();
			}

			control._recheckTimer.Interval = new TimeSpan(0, 0, delayMinutes, 0);
			
			control.StartRecheckTimer();
		}


		private void StopRecheckTimer()
		{
			if (null != _recheckTimer)
			{
				_recheckTimer.Tick -= OnRecheckTimerTick;
				_recheckTimer.Stop();
				_recheckTimer = null;
				_recheckTimerTag = null;
			}
		}

		private void StartRecheckTimer()
		{
			if (	!_isInitializing
				 && !DesignerProperties.GetIsInDesignMode(this)
				 && this.AutoStart
				 && this.UpdateController != null
				 && this.UpdateController.CurrentUpdate == null
				 && this.UpdateController.ControllerState == DisplayStyle.Idle
				 && this._viewModel.State == UpdateState2.NoUpdateAvailable
				 && _recheckTimer != null)
			{
				_recheckTimer.Start();
			}
			else if (null != _recheckTimer)
			{
				// We sometimes need to stop an already running timer
				ResetRecheckTimer();
			}
		}

		private void ResetRecheckTimer()
		{
			DispatcherTimer delayTimer = _recheckTimer;

			if (null != delayTimer)
			{
				delayTimer.Stop();
				_recheckTimerTag = new object();
				_recheckTimer.Tag = _recheckTimerTag;
			}
		}

		private void OnRecheckTimerTick(Object sender, EventArgs e)
		{
			DispatcherTimer delayTimer = sender as DispatcherTimer;

			if (null != delayTimer
				&& delayTimer.Tag == _recheckTimerTag)
			{
			
				// Just do the update check
				if (	this._viewModel.State == UpdateState2.NoUpdateAvailable 
					 || this._viewModel.State == UpdateState2.Idle)
				{
					((IUpdateApplication)this).StartCheck();
				}
			}
		}


		/// <summary>
		/// Determines the delay (in seconds) after which the display is hidden automatically. 0 disables auto hiding.
		/// </summary>
		/// <seealso cref="AutoHide"/>
		public int AutoHideDelaySeconds
		{
			get
			{
				return (int)this.GetValue(AutoHideDelaySecondsProperty);
			}
			set
			{
				this.SetValue(AutoHideDelaySecondsProperty, value);
			}
		}

		private static bool ValidateAutoHideDelaySeconds(object value)
		{
			int delaySeconds = (int)value;

			return (delaySeconds >= 0 && delaySeconds < Int32.MaxValue);
		}

		private static void OnAutoHideDelaySecondsChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			UpdateDisplay control = (UpdateDisplay)sender;
			int delaySeconds = (int)e.NewValue;

			// Stop the timer if delay is 0
			if (delaySeconds == 0)
			{
				if (null != control._autoHideTimer)
					control.StopAutoHideTimer();

				return;
			}

			if (control._autoHideTimer == null)
			{
				// Create a tag to track this countdown - we can't access the 
				// timer in the Tick event to change its Interval.
				control._autoHideTimerTag = new object();

				control._autoHideTimer = new System.Windows.Threading.DispatcherTimer();
				control._autoHideTimer.Tick += control.OnAutoHideTimerTick;
				control._autoHideTimer.Tag = control._autoHideTimerTag;
			}
			else
			{
				// If we are in the middle of an autohide countdown, create a new tag
				// so that the old one won't trip the Tick event.
				control.ResetAutoHideTimer();
			}

			control._autoHideTimer.Interval = new TimeSpan(0, 0, delaySeconds);

			control.StartAutoHideTimer();
		}

		private void StartAutoHideTimer()
		{
			DispatcherTimer delayTimer = _autoHideTimer;
			
			if (	null != delayTimer
				 && _viewModel.State != UpdateState2.Checking
				 && _viewModel.State != UpdateState2.Downloading
				 && _viewModel.LastError == null
				 && !DesignerProperties.GetIsInDesignMode(this))
			{
				delayTimer.Start();
			}
		}

		private void StopAutoHideTimer()
		{
			if (null != _autoHideTimer)
			{
				_autoHideTimer.Tick -= OnAutoHideTimerTick;
				_autoHideTimer.Stop();
				_autoHideTimer = null;
				_autoHideStartTime = null;
				AutoHide = false;
			}
		}

		private void ResetAutoHideTimer()
		{
			DispatcherTimer delayTimer = _autoHideTimer;

			if (null != delayTimer)
			{
				delayTimer.Stop();
				_autoHideTimerTag = new object();
				_autoHideTimer.Tag = _autoHideTimerTag;
				_autoHideStartTime = null;
				AutoHide = false;
			}
		}

		private void OnAutoHideTimerTick(Object sender, EventArgs e)
		{
			DispatcherTimer delayTimer = sender as DispatcherTimer;

			if (null != delayTimer
				&& delayTimer.Tag == _autoHideTimerTag
				&& !AutoHide)
			{
				if (!_autoHideStartTime.HasValue)
				{
					_autoHideStartTime = DateTime.Now;

					if (!IsDetailsOpen)
					{
						if (!IsMouseOver)
						{
							AutoHide = true;
						}
						else
						{
							ResetAutoHideTimer();
						}
					}
					else
					{
						ResetAutoHideTimer();
					}
				}
			}
			else
			{
				// Stop the timer to clean up;
				delayTimer.Stop();
			}
		}

		private void ResetAutoHideCountdown()
		{
			int delaySeconds = this.AutoHideDelaySeconds;

			if (delaySeconds == 0)
			{
				return;
			}

			if (_autoHideStartTime.HasValue)
			{
				this._autoHideStartTime = null;
				InvalidateVisual();
			}

			ResetAutoHideTimer();
			StartAutoHideTimer();
		}

		#endregion // Controller Behavior


		#region ShowUpdateSummary property and support
		/// <summary>
		/// Gets/Sets a value that indicates whether the Update Display should display the
		/// update summary section. <see langword="true" /> if it is shown, 
		/// <see langword="false" /> otherwise.
		/// </summary>
		/// <seealso cref="NoUpdateCustomText"/>
		/// <seealso cref="NoUpdateDisplayHtml"/>
		/// <seealso cref="NoUpdateDisplayText"/>
		/// <seealso cref="NoUpdateImageLarge"/>
		/// <seealso cref="NoUpdateImageSmall"/>
		/// <seealso cref="ReadyToApplyCustomText"/>
		/// <seealso cref="ReadyToApplyImageLarge"/>
		/// <seealso cref="ReadyToApplyImageSmall"/>
		/// <seealso cref="SummaryCustomHtml"/>
		/// <seealso cref="SummaryCustomText"/>
		public bool ShowUpdateSummary
		{
			get
			{
				return (bool)this.GetValue(ShowUpdateSummaryProperty);
			}
			set
			{
				this.SetValue(ShowUpdateSummaryProperty, value);
			}
		}

		internal static void OnShowUpdateSummaryChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
		{
			if (sender is UpdateDetailsDisplay)
			{
				if ((bool)e.NewValue == true)
				{
					// The display is bigger so change the minimum height
					((UpdateDisplay)sender).MinHeight = 272d;
				}
				else
				{
					((UpdateDisplay)sender).MinHeight = 200d;
				}
			}
		}

		#endregion // ShowUpdateSummary property and support

		#endregion // Properties 
		
		#region Events

		/// <summary>
		/// Occurs when an update has been downloaded and is ready to install
		/// </summary>
		public static RoutedEvent UpdateReadyEvent;

		/// <summary>
		/// Occurs when an update has been downloaded and is ready to install
		/// </summary>
		public event RoutedEventHandler UpdateReady
		{
			add
			{
				AddHandler(UpdateReadyEvent, value);
			}
			remove
			{
				RemoveHandler(UpdateReadyEvent, value);
			}
		}

		event EventHandler IUpdateApplication.StateChanged
		{
			add
			{
				_stateChanged += value;
			}
			remove
			{
				_stateChanged -= value;
			}
		}

		/// <summary>
		/// Called when the update is downloaded and ready to apply
		/// </summary>
		protected virtual void OnUpdateReady()
		{
			RoutedEventArgs arg = new RoutedEventArgs();

			arg.RoutedEvent = UpdateReadyEvent;

			RaiseEvent(arg);
		}
		
		/// <summary>
		/// Called when a change is made in the controller
		/// </summary>
		/// <param name="sender">Sender of the event</param>
		/// <param name="e">Event args</param>
		private void Controller_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			if (base.Dispatcher.Thread != Thread.CurrentThread)
			{
				this.Dispatcher.Invoke(DispatcherPriority.DataBind,
					new PropertyChangedEventHandler(this.Controller_PropertyChanged),
					sender, new object[] { e });
				
				return;
			}

			ResetAutoHideCountdown();

			if (AutoHideDelaySeconds != 0)
				AutoHide = false;

			if(e.PropertyName == "ApplicationId")
			{
				this.ApplicationId = _viewModel.Controller.ApplicationId;
			}

			if(e.PropertyName == "PublicKeyToken")
			{
				this.PublicKeyToken = _viewModel.Controller.PublicKeyToken;
			}

			if(e.PropertyName == "UpdateLocation")
			{
				this.UpdateLocation = _viewModel.Controller.UpdateLocation;
			}

			if(e.PropertyName == "UseHostAssemblyVersion")
			{
				this.UseHostAssemblyVersion = _viewModel.Controller.UseHostAssemblyVersion;
			}

			if(e.PropertyName == "Version")
			{
				this.Version = this.UpdateController.Version.ToString();
			}

			if(e.PropertyName == "ControlledRolloutEnabled")
			{
				this.ControlledRolloutEnabled = this.UpdateController.ControlledRolloutEnabled;
			}

			if(e.PropertyName == "ControlledRolloutHours")
			{
				this.ControlledRolloutHours = this.UpdateController.ControlledRolloutHours;
			}

			if(e.PropertyName == "DisableControllerIpc")
			{
				this.DisableControllerIpc = this.UpdateController.DisableControllerIpc;
			}

			if(e.PropertyName== "ElevationType")
			{
				this.ElevationType = this.UpdateController.ElevationType;
			}

			if(e.PropertyName == "PreferredDownloadPath")
			{
				this.PreferredDownloadPath = this.UpdateController.PreferredDownloadPath;
			}

			if(e.PropertyName == "UpdateLocationDomain")
			{
				this.UpdateLocationDomain = this.UpdateController.UpdateLocationDomain;
			}

			if(e.PropertyName == "UpdateLocationPassword")
			{
				this.UpdateLocationPassword = this.UpdateController.UpdateLocationPassword;
			}

			if(e.PropertyName == "UpdateLocationUserName")
			{
				this.UpdateLocationUserName = this.UpdateController.UpdateLocationUserName;
			}
			
			if(e.PropertyName == "EnableAutoChaining")
			{
				this.EnableAutoChaining = this.UpdateController.EnableAutoChaining;
			}

			if(e.PropertyName == "EnableTestUpdates")
			{
				this.EnableTestUpdates = this.UpdateController.EnableTestUpdates;
			}

			if (e.PropertyName == "BytesDownloaded")
			{
				this.BytesDownloaded = this._viewModel.DownloadedBytes;
				UpdateDownloadStatistics();
			}

			if (e.PropertyName == "CurrentUpdate")
			{
				if (this._viewModel.State == UpdateState2.NoUpdateAvailable)
				{
					this.CurrentUpdate = null;
				}
				else
				{
					this.CurrentUpdate = _viewModel.CurrentUpdate;
				}
			}

			if (e.PropertyName == "TotalBytes")
			{
				this.TotalBytes = this._viewModel.TotalBytes;
			}

			if (e.PropertyName == "UpdateState")
			{
				this.UpdateState = (UpdateState)Enum.ToObject(typeof(UpdateState), _viewModel.State);

				if (_viewModel.LastError == null && _viewModel.State == UpdateState2.ReadyToApply)
				{
					RaiseUpdateReadyEvent();
				}
				else
				{
					// When the state is set to NoUpdateAvailable or Idle, we need to
					// restart the NoUpdateAvailable checker.
					StartRecheckTimer();
				}

				// Refresh display properties related to the UpdateState
				NoUpdateDisplayText = _viewModel.Controller.NoUpdateDisplayText;
				NoUpdateDisplayHtml = _viewModel.Controller.NoUpdateDisplayHtml;

				// When no update is available, be sure current update information is reset.
				if (_viewModel.State == UpdateState2.NoUpdateAvailable
					&& _viewModel.Controller.CurrentUpdate != null)
				{
					CurrentUpdate = null;
				}
			}

			if (e.PropertyName == "Error")
			{
				Error = _viewModel.LastError;
			}

			RefreshLanguageDependentValues();
		}

		#endregion // Events


		#region Methods

		private void RaiseUpdateReadyEvent()
		{
			OnUpdateReady();
		}
		
		/// <summary>
		/// Updates the download statistics
		/// </summary>
		void UpdateDownloadStatistics()
		{
			double percentCompleted = 0;

			// Check against TotalBytes
			if (_viewModel.CurrentUpdate != null && _viewModel.TotalBytes > 0)
			{
				percentCompleted = Math.Round(((double)this.BytesDownloaded / (double)_viewModel.TotalBytes) * 100d, 2);
			}

			this.PercentDownloaded = percentCompleted;
			this.DownloadProgressIsNondeterministic = this.BytesDownloaded == 0;

			// calculate download time remaining...			
			if (_resetTimeRemaining)
			{
				_resetTimeRemainingTime = DateTime.Now;
				_resetTimeRemainingBytes = this.BytesDownloaded;
				_resetTimeRemaining = false;
			}

			double bytesPerSecond = 0;

			TimeSpan timeElapsed = DateTime.Now.Subtract(_resetTimeRemainingTime);

			if (timeElapsed.TotalSeconds > 0)
			{
				bytesPerSecond = (this.BytesDownloaded - _resetTimeRemainingBytes) / timeElapsed.TotalSeconds;
			}

			if (bytesPerSecond > 0)
			{
				long bytesRemaining = _viewModel.TotalBytes - this.BytesDownloaded;
				int secondsRemaining = Convert.ToInt32(bytesRemaining / bytesPerSecond);

				this.EstimatedDownloadTimeRemaining = new TimeSpan(0, 0, secondsRemaining);
			}
		}
        
		/// <summary>
		/// Triggers the start of an update check if <see cref="AutoStart"/> = true
		/// </summary>
		private void TriggerUpdateCheck()
		{
			if (_isInitializing)
				return;

			bool isInDesignMode = DesignerProperties.GetIsInDesignMode(this);
						
			
			if (	!isInDesignMode
				 && this.AutoStart 
				 && this.UpdateController != null 
				 && this.UpdateController.CurrentUpdate == null				
				 && this.UpdateController.ControllerState == DisplayStyle.Idle
				 && Visibility == Visibility.Visible
				 && _autoCheckTriggered == false)
			{				
				_autoCheckTriggered = true; // trigger 1st update check

				((IUpdateApplication)this).StartCheck();
			}
		}

		/// <summary>
		/// Starts an update check
		/// </summary>
		public void StartUpdateCheck()
		{
			((IUpdateApplication)this).StartCheck();
		}

		private void OnContextMenuOpenDetailsClick(object sender, RoutedEventArgs e)
		{
			((IUpdateApplication)this).ShowDetails();
		}

		internal void OnActionButtonClick(object sender, RoutedEventArgs e)
		{
			if (Error != null)
			{
				if (this.UpdateState == LannoRex.Api.Wpf.UpdateState.Updating)
				{
					return;
				}

				((IUpdateApplication)this).StartCheck();
				return;
			}

			switch (this.UpdateState)
			{
				case LannoRex.Api.Wpf.UpdateState.Idle:
				case LannoRex.Api.Wpf.UpdateState.NoUpdateAvailable:
					((IUpdateApplication)this).StartCheck();
					break;
				case LannoRex.Api.Wpf.UpdateState.Checking:
				case LannoRex.Api.Wpf.UpdateState.Downloading:
					((IUpdateApplication)this).Cancel();
					break;
				case LannoRex.Api.Wpf.UpdateState.ReadyToApply:
					((IUpdateApplication)this).ApplyUpdate();
					break;
			}
		}

		private void OnCloseButtonClick(object sender, RoutedEventArgs e)
		{
			IsDetailsOpen = false;
		}

		private void OnClickButtonClick(object sender, RoutedEventArgs e)
		{
			ResetAutoHideCountdown();

			IUpdateApplication application = this;

			if (ClickAction == UpdateControlClickAction.Update)
			{
				if (_viewModel.Controller != null
					&& !_viewModel.Controller.IsBusy)
				{
					if (_viewModel.State == UpdateState2.Idle)
					{
						application.StartCheck();
					}
					else if (_viewModel.State == UpdateState2.ReadyToApply)
					{
						application.ApplyUpdate();
					}
					else if (_viewModel.LastError != null)
					{
						application.StartCheck();
					}
				}

				return;
			}

			if (ClickAction == UpdateControlClickAction.ShowDetailsForm)
			{
				application.ShowDetails();
			}
		}

		void IUpdateApplication.ApplyUpdate()
		{
			UpdateController controller = this.UpdateController;

			if (controller != null)
			{
				UpdateInformation curUpdate = this.UpdateController.CurrentUpdate;
				if (curUpdate != null)
				{
					if (curUpdate.IsDownloaded)
					{
						if (this.UpdateController.ControllerState != DisplayStyle.Idle
							|| this.UpdateController.IsDisposed == true)
						{
							return;
						}

						IDictionary sharedProperties = this.InitialSharedProperties;

						if (sharedProperties != null && sharedProperties.Count == 0)
						{
							sharedProperties = null;
						}

						try
						{
							this.UpdateController.ApplyUpdateCore(
								this.ApplyUpdateOptions,
								sharedProperties,
								true);
						}
						catch (System.InvalidOperationException)
						{
						}
						catch (InstanceShutdownException)
						{
						}
						catch (ValidationException)
						{
						}
						catch (UpdateException)
						{
						}
					}
				}
			}
		}

		/// <summary>
		/// Requests an update check
		/// </summary>
		void IUpdateApplication.StartCheck()
		{
			UpdateController controller = this.UpdateController;

			if (controller != null
				&& controller.ControllerState == DisplayStyle.Idle
				&& !controller.IsDisposed)
			{
				this._viewModel.StartCheck();
			}
		}

		void IUpdateApplication.Cancel()
		{
			UpdateController controller = this.UpdateController;

			if (controller != null)
			{
				if(controller.IsBusy)
					this.UpdateController.CancelAsync();
			}
		}

		void IUpdateApplication.ShowDetails()
		{
			this.IsDetailsOpen = true;
		}

		#endregion // Methods
	}
}
