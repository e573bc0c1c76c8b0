/*
 * Design-time drop-down editors for the property grid: one for ApplyUpdateOptions flags, one for
 * multiline text and one for versions. ApplyUpdateOptionsPanel keeps a working flags value that
 * every control handler changes one flag at a time before UpdateControls redraws the dependent
 * check boxes from it. The Options getter then drops flag combinations that contradict each other.
 * Each editor shows its control through DropDownControl, which returns when the drop-down closes,
 * and then reads the edited value back from the control.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace LannoRex.Api
{
#pragma warning disable CS1591 // Kein XML-Kommentar für öffentlich sichtbaren Typ oder Element.
	/// <summary>
	/// Event data carrying a single integer that is fixed at construction.
	/// </summary>
	internal class ValueEventArgs : EventArgs
	{
		private int _value;

		public ValueEventArgs(int value)
		{
			_value = value;
		}
		public int Value
		{
			get { return _value; }
		}
	}
	internal class ApplyUpdateOptionsPanel : UserControl
	{
		/// <summary>
		/// Owns the tooltip, so Dispose releases it together with the panel.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		/// <summary>
		/// Working flags value, seeded by the constructor, changed by the handlers and normalized
		/// by Options.
		/// </summary>
		private ApplyUpdateOptions _applyUpdateOptions;
		private CheckBox cbRestart;
		private CheckBox cbAutoClose;
		private CheckBox cbShowUpdateWindow;
		private CheckBox cbKeepUpdateFile;
		private CheckBox cbWaitForUpdateCompletion;
		private RadioButton rbAppShutdown;
		private RadioButton rbNoAppShutdown;
		private ToolTip toolTip1;

		public ApplyUpdateOptionsPanel(ApplyUpdateOptions applyUpdateOptions)
		{
			InitializeComponent();

			_applyUpdateOptions = applyUpdateOptions;
			// Runs after InitializeComponent, so setting the controls here already fires their
			// CheckedChanged handlers; UpdateControls restores the field afterwards.
			UpdateControls();
		}


		/// <summary>
		/// Mutates the stored field while reading it. For example, NoShutdown | NoRestart |
		/// WaitForCompletion becomes NoShutdown | WaitForCompletion. Without NoShutdown,
		/// WaitForCompletion is cleared instead. NoUpdateWindow always clears AutoClose.
		/// </summary>
		public ApplyUpdateOptions Options
		{
			get
			{
				// sanity checks
				if ((_applyUpdateOptions & ApplyUpdateOptions.NoShutdown) == ApplyUpdateOptions.NoShutdown)
				{
					_applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.NoRestart;
				}
				else
				{
					// update shutdown --> not wait for update completion
					_applyUpdateOptions &= ~ApplyUpdateOptions.WaitForCompletion;
				}
				if ((_applyUpdateOptions & ApplyUpdateOptions.NoUpdateWindow) == ApplyUpdateOptions.NoUpdateWindow)
				{	// no update window --> no auto close
					_applyUpdateOptions &= ~ApplyUpdateOptions.AutoClose;
				}

				return _applyUpdateOptions;
			}
		}

		/// <summary>
		/// Setting Checked fires the CheckedChanged handlers, which rewrite the field and call back
		/// into this method. The snapshot taken first and restored in finally keeps those cascaded
		/// changes out of the stored flags, so only the change that started the cascade survives.
		/// </summary>
		private void UpdateControls()
		{
			ApplyUpdateOptions applyUpdateOptions = _applyUpdateOptions;
			try
			{
				// update shutdown mode (automatic/manual)
				rbAppShutdown.Checked = (applyUpdateOptions & ApplyUpdateOptions.NoShutdown) == 0;
				rbNoAppShutdown.Checked = !rbAppShutdown.Checked;
				// Restart is only offered when the application is shut down, and waiting for
				// completion only when it is not, so each check box is cleared while it is
				// disabled.
				cbRestart.Enabled = rbAppShutdown.Checked;
				if (cbRestart.Enabled)
					cbRestart.Checked = (applyUpdateOptions & ApplyUpdateOptions.NoRestart) == 0;
				else
					cbRestart.Checked = false;
				// Waiting for completion is only offered when the application keeps running; the
				// box is cleared while it is disabled.
				cbWaitForUpdateCompletion.Enabled = rbNoAppShutdown.Checked;
				if (cbWaitForUpdateCompletion.Enabled)
					cbWaitForUpdateCompletion.Checked = (applyUpdateOptions & ApplyUpdateOptions.WaitForCompletion) == ApplyUpdateOptions.WaitForCompletion;
				else
					cbWaitForUpdateCompletion.Checked = false;

				// update window mode (shown/hidden)
				cbShowUpdateWindow.Checked = (applyUpdateOptions & ApplyUpdateOptions.NoUpdateWindow) == 0;
				// Auto close depends on a visible update window; disabling the box also unchecks
				// it.
				cbAutoClose.Enabled = cbShowUpdateWindow.Checked;
				if (cbAutoClose.Enabled)
					cbAutoClose.Checked = (applyUpdateOptions & ApplyUpdateOptions.AutoClose) == ApplyUpdateOptions.AutoClose;
				else
					cbAutoClose.Checked = false;

				// delete update file after update
				cbKeepUpdateFile.Checked = (applyUpdateOptions & ApplyUpdateOptions.KeepUpdateFile) == 0;
			}
			finally
			{
				_applyUpdateOptions = applyUpdateOptions;
			}
		}

		/// <summary>
		/// Each handler maps its control to one flag and then refreshes the controls, because the
		/// restart, wait and auto-close boxes depend on other flags.
		/// </summary>
		private void cbRestart_CheckedChanged(object sender, EventArgs e)
		{
            if (cbRestart.Checked)
                _applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.NoRestart;
            else
                _applyUpdateOptions |= ApplyUpdateOptions.NoRestart;
            UpdateControls();
		}
		private void cbShowUpdateWindow_CheckedChanged(object sender, EventArgs e)
		{
			if (cbShowUpdateWindow.Checked)
				_applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.NoUpdateWindow;
			else
				_applyUpdateOptions |= ApplyUpdateOptions.NoUpdateWindow;
			UpdateControls();
		}
		private void cbAutoClose_CheckedChanged(object sender, EventArgs e)
		{
			if (cbAutoClose.Checked)
				_applyUpdateOptions = _applyUpdateOptions | ApplyUpdateOptions.AutoClose;
			else
				_applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.AutoClose;
			UpdateControls();
		}
		/// <summary>
		/// The box is checked when KeepUpdateFile is clear, so its handler clears the flag on check
		/// and sets it on uncheck.
		/// </summary>
		private void cbKeepUpdateFile_CheckedChanged(object sender, EventArgs e)
		{
			if (cbKeepUpdateFile.Checked)
				_applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.KeepUpdateFile;
			else
				_applyUpdateOptions |= ApplyUpdateOptions.KeepUpdateFile;
			UpdateControls();
		}
		private void rbAppShutdown_CheckedChanged(object sender, EventArgs e)
		{
			if (rbAppShutdown.Checked)
				_applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.NoShutdown;
			else
				_applyUpdateOptions |= ApplyUpdateOptions.NoShutdown;
			UpdateControls();
		}
		/// <summary>
		/// Choosing no shutdown also turns on WaitForCompletion, so the wait box comes up checked
		/// by default.
		/// </summary>
		private void rbNoAppShutdown_CheckedChanged(object sender, EventArgs e)
		{
			if (rbNoAppShutdown.Checked)
				_applyUpdateOptions = _applyUpdateOptions | ApplyUpdateOptions.NoShutdown | ApplyUpdateOptions.WaitForCompletion;
			else
				_applyUpdateOptions = _applyUpdateOptions & ~ApplyUpdateOptions.NoShutdown;
			UpdateControls();
		}

		/// <summary>
		/// No other control depends on WaitForCompletion, so this handler skips the refresh.
		/// </summary>
		private void cbWaitForUpdateCompletion_CheckedChanged(object sender, EventArgs e)
		{
			if (cbWaitForUpdateCompletion.Checked)
				_applyUpdateOptions |= ApplyUpdateOptions.WaitForCompletion;
			else
				_applyUpdateOptions &= ~ApplyUpdateOptions.WaitForCompletion;
		}

		/// <summary> 
		/// Verwendete Ressourcen bereinigen.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Vom Komponenten-Designer generierter Code

		/// <summary> 
		/// Erforderliche Methode für die Designerunterstützung. 
		/// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ApplyUpdateOptionsPanel));
            cbRestart = new CheckBox();
            cbAutoClose = new CheckBox();
            cbShowUpdateWindow = new CheckBox();
            cbKeepUpdateFile = new CheckBox();
            cbWaitForUpdateCompletion = new CheckBox();
            rbAppShutdown = new RadioButton();
            rbNoAppShutdown = new RadioButton();
            toolTip1 = new ToolTip(components);
            SuspendLayout();
            // 
            // cbRestart
            // 
            resources.ApplyResources(cbRestart, "cbRestart");
            cbRestart.Name = "cbRestart";
            toolTip1.SetToolTip(cbRestart, resources.GetString("cbRestart.ToolTip"));
            cbRestart.UseVisualStyleBackColor = true;
            cbRestart.CheckedChanged += new EventHandler(cbRestart_CheckedChanged);
            // 
            // cbAutoClose
            // 
            resources.ApplyResources(cbAutoClose, "cbAutoClose");
            cbAutoClose.Name = "cbAutoClose";
            toolTip1.SetToolTip(cbAutoClose, resources.GetString("cbAutoClose.ToolTip"));
            cbAutoClose.UseVisualStyleBackColor = true;
            cbAutoClose.CheckedChanged += new EventHandler(cbAutoClose_CheckedChanged);
            // 
            // cbShowUpdateWindow
            // 
            resources.ApplyResources(cbShowUpdateWindow, "cbShowUpdateWindow");
            cbShowUpdateWindow.Name = "cbShowUpdateWindow";
            toolTip1.SetToolTip(cbShowUpdateWindow, resources.GetString("cbShowUpdateWindow.ToolTip"));
            cbShowUpdateWindow.UseVisualStyleBackColor = true;
            cbShowUpdateWindow.CheckedChanged += new EventHandler(cbShowUpdateWindow_CheckedChanged);
            // 
            // cbKeepUpdateFile
            // 
            resources.ApplyResources(cbKeepUpdateFile, "cbKeepUpdateFile");
            cbKeepUpdateFile.Name = "cbKeepUpdateFile";
            toolTip1.SetToolTip(cbKeepUpdateFile, resources.GetString("cbKeepUpdateFile.ToolTip"));
            cbKeepUpdateFile.UseVisualStyleBackColor = true;
            cbKeepUpdateFile.CheckedChanged += new EventHandler(cbKeepUpdateFile_CheckedChanged);
            // 
            // cbWaitForUpdateCompletion
            // 
            resources.ApplyResources(cbWaitForUpdateCompletion, "cbWaitForUpdateCompletion");
            cbWaitForUpdateCompletion.Name = "cbWaitForUpdateCompletion";
            toolTip1.SetToolTip(cbWaitForUpdateCompletion, resources.GetString("cbWaitForUpdateCompletion.ToolTip"));
            cbWaitForUpdateCompletion.UseVisualStyleBackColor = true;
            cbWaitForUpdateCompletion.CheckedChanged += new EventHandler(cbWaitForUpdateCompletion_CheckedChanged);
            // 
            // rbAppShutdown
            // 
            resources.ApplyResources(rbAppShutdown, "rbAppShutdown");
            rbAppShutdown.Name = "rbAppShutdown";
            rbAppShutdown.TabStop = true;
            toolTip1.SetToolTip(rbAppShutdown, resources.GetString("rbAppShutdown.ToolTip"));
            rbAppShutdown.UseVisualStyleBackColor = true;
            rbAppShutdown.CheckedChanged += new EventHandler(rbAppShutdown_CheckedChanged);
            // 
            // rbNoAppShutdown
            // 
            resources.ApplyResources(rbNoAppShutdown, "rbNoAppShutdown");
            rbNoAppShutdown.Name = "rbNoAppShutdown";
            rbNoAppShutdown.TabStop = true;
            toolTip1.SetToolTip(rbNoAppShutdown, resources.GetString("rbNoAppShutdown.ToolTip"));
            rbNoAppShutdown.UseVisualStyleBackColor = true;
            rbNoAppShutdown.CheckedChanged += new EventHandler(rbNoAppShutdown_CheckedChanged);
            // 
            // ApplyUpdateOptionsPanel
            // 
            resources.ApplyResources(this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(rbNoAppShutdown);
            Controls.Add(rbAppShutdown);
            Controls.Add(cbWaitForUpdateCompletion);
            Controls.Add(cbKeepUpdateFile);
            Controls.Add(cbAutoClose);
            Controls.Add(cbShowUpdateWindow);
            Controls.Add(cbRestart);
            Name = "ApplyUpdateOptionsEditor";
            ResumeLayout(false);
            PerformLayout();

        }
#endregion
	}

	/// <summary>
	/// Shows ApplyUpdateOptionsPanel as a drop-down and returns its normalized Options once it
	/// closes.
	/// </summary>
	internal class ApplyUpdateOptionsEditor : UITypeEditor
	{

		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, System.IServiceProvider provider, object value)
		{
			if (provider == null)
				throw new ArgumentNullException(nameof(provider));

			ApplyUpdateOptionsPanel editorControl;
			IWindowsFormsEditorService editorService = provider.GetService(typeof(IWindowsFormsEditorService)) as IWindowsFormsEditorService;

			if (editorService != null)
			{
				// The value must unbox to ApplyUpdateOptions; a null value throws on this cast.
				editorControl = new ApplyUpdateOptionsPanel((ApplyUpdateOptions)value);
				editorService.DropDownControl(editorControl);
				return editorControl.Options;
			}
			// Without an editor service the value comes back unchanged.
			return value;
		}
	}
	/// <summary>
	/// Edits a string in a 300 by 100 multiline text box with vertical scrolling and word wrap,
	/// returning the box's text after the drop-down closes.
	/// </summary>
	internal class MultilineTextEditor : UITypeEditor
	{

		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, System.IServiceProvider provider, object value)
		{
			if (provider == null)
				throw new ArgumentNullException(nameof(provider));

			IWindowsFormsEditorService editorService = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
			if (editorService != null)
			{
				var editorControl = new TextBox();
				editorControl.Multiline = true;
				editorControl.Size= new System.Drawing.Size(300,100);
				editorControl.ScrollBars = ScrollBars.Vertical;
				editorControl.WordWrap = true;
				editorControl.Text = (string)value;
				editorService.DropDownControl(editorControl);
				return editorControl.Text;
			}
			return value;
		}
	}
	/// <summary>
	/// Edits a System.Version through VersionInputControl and returns its CurrentVersion after the
	/// drop-down closes.
	/// </summary>
	internal class VersionEditor : UITypeEditor
	{

		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, System.IServiceProvider provider, object value)
		{
			if (provider == null)
				throw new ArgumentNullException(nameof(provider));

			IWindowsFormsEditorService editorService = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
			if (editorService != null)
			{
				bool useHostAssemblyVersion = false;
				// The host-version switch is read from the edited object only when it is an
				// UpdateController; any other instance, or no context, leaves it false.
				if (context != null)
				{
					if (context.Instance is UpdateController controller)
						useHostAssemblyVersion = controller.UseHostAssemblyVersion;
				}
				var control = new VersionInputControl((System.Version)value, useHostAssemblyVersion);
				editorService.DropDownControl(control);
				return control.CurrentVersion;
			}
			return value;
		}

	}
#pragma warning restore CS1591 // Kein XML-Kommentar für öffentlich sichtbaren Typ oder Element.
}
