/// <summary>
/// Hosts borderless, always-on-top drop-down forms that close themselves on an outside click, on
/// application deactivation or on Escape, and a context menu whose items follow an update view
/// model. DropDownHostForm places itself against an anchor rectangle within the screen's working
/// area, registers with PopupHookManager before showing, and raises PageClosed with a PageEventArgs
/// that carries the close reason. PopupHookManager's hook procedure looks at mouse-down messages
/// and tests each click against the popup on top of its stack. For a click outside that popup's
/// screen bounds it calls the popup's callback and swallows the message when the callback returns
/// true. UpdateContextMenu2 recomputes item visibility on every view model property change and
/// forwards each click to IUpdateApplication.
/// </summary>
internal class
	PageEventArgs : System.EventArgs {
	private AlignmentMode
		page;

	public PageEventArgs(AlignmentMode page)
		=> this.page = page;

	public AlignmentMode Page
		=> page;

}

internal class
	DropDownHostForm : System.Windows.Forms.Form {
	/// <summary>
	/// WndProc acts on this message only when its wParam is zero, which Win32 sends to the
	/// application that is losing activation.
	/// </summary>
	private const int WmActivateApp = 0x001C;

	/// <summary>
	/// CreateParams ORs this into the extended style so the drop-down stays above other windows.
	/// </summary>
	private const int WsExTopmost = 0x00000008;

	/// <summary>
	/// ReleaseAndNotify sets this once, so closing and then disposing removes the popup and raises
	/// PageClosed only once.
	/// </summary>
	private bool
		released;

	/// <summary>
	/// Reason passed in PageEventArgs. Each show resets it to CloseCalled, and the automatic close
	/// paths overwrite it with AppFocusChange or Keyboard.
	/// </summary>
	private AlignmentMode
		closeReason;

	/// <summary>
	/// When true, outside clicks, application deactivation and Escape all leave the form open.
	/// </summary>
	private bool
		suppressAutoClose;

	/// <summary>
	/// Clicks on these window handles don't count as outside clicks. Only the keys are used, and
	/// every value is null.
	/// </summary>
	private System.Collections.Generic.Dictionary<nint, object> registeredHandles;

	/// <summary>
	/// Decides whether an automatic close hides the form, which keeps it for reuse, or closes it.
	/// </summary>
	private bool
		hideOnClose;

	/// <summary>
	/// No border, no taskbar button and manual start position, so the Show methods alone decide
	/// where the form appears.
	/// </summary>
	public
		DropDownHostForm() {
		base.MaximizeBox = false;
		base.ControlBox = false;
		base.MinimizeBox = false;
		base.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
		this.BackColor = System.Drawing.SystemColors.Window;
		this.ForeColor = System.Drawing.SystemColors.WindowText;
		base.ShowInTaskbar = false;
		base.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
		registeredHandles = new System.Collections.Generic.Dictionary<nint, object>();
	}

	protected bool HideOnClose {
		get
			=> hideOnClose;

		set
			=> hideOnClose = value;
	}

	protected bool SuppressAutoClose {
		get
			=> suppressAutoClose;

		set
			=> suppressAutoClose = value;
	}

	public void
		RegisterHandle(nint handle) {
		// Dictionary.Add throws ArgumentException if the same handle is registered twice.
		registeredHandles.Add(handle, null);
	}

	public void
		UnregisterHandle(nint handle) {
		// Removing a handle that was never registered does nothing.
		registeredHandles.Remove(handle);
	}

	/// <summary>
	/// Hides without disposing, drops the popup from the hook manager and raises PageClosed with
	/// the current reason. It doesn't set released, so a later close or dispose raises PageClosed
	/// again.
	/// </summary>
	public void
		HideDropDown() {
		base.Hide();
		PopupHookManager.RemovePopup(this);
		OnPageClosed(new PageEventArgs(closeReason));
	}

	protected
		override System.Windows.Forms.CreateParams CreateParams {
		get {
			var createParams = base.CreateParams;
			createParams.ExStyle |= WsExTopmost;
			return createParams;
		}
	}

	protected void
		SetCloseReason(AlignmentMode reason) {
		closeReason = reason;
	}

	public void
		ShowBelowAnchor(System.Windows.Forms.Form owner, System.Drawing.Rectangle anchor)
		=> ShowAtDirection(owner, anchor, System.Windows.Forms.ToolStripDropDownDirection.BelowRight);

	public void
		ShowAtDirection(System.Windows.Forms.Form owner, System.Drawing.Rectangle anchor, System.Windows.Forms.ToolStripDropDownDirection direction)
		=> ShowPositioned(owner, anchor, false, direction);

	/// <summary>
	/// The location is computed from the form's current Size before Show. closeReason is reset
	/// before the popup is registered, so a close that no automatic trigger caused reports
	/// CloseCalled. A Default direction is treated as BelowRight.
	/// </summary>
	public
		void ShowPositioned(System.Windows.Forms.Form
			owner, System.Drawing.Rectangle anchor, bool centered,
			System.Windows.Forms.ToolStripDropDownDirection direction) {
		if(owner == null)
			throw new System.ArgumentNullException(nameof(owner));

		if(direction == System.Windows.Forms.ToolStripDropDownDirection.Default)
			direction = System.Windows.Forms.ToolStripDropDownDirection.BelowRight;

		if(centered)
			PositionCentered(anchor);
		else
			PositionAtAnchor(anchor, direction);

		closeReason = AlignmentMode.CloseCalled;
		PopupHookManager.AddPopup(this, HandleOutsideClick);
		base.Show(owner);
		base.Activate();
	}

	/// <summary>
	/// Places the form exactly at x,y, with no clamping to the working area and no null check on
	/// owner.
	/// </summary>
	public void ShowAtLocation(System.Windows.Forms.Form owner, int x, int y) {
		base.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
		base.Location = new System.Drawing.Point(x, y);
		closeReason = AlignmentMode.CloseCalled;
		PopupHookManager.AddPopup(this, HandleOutsideClick);
		base.Show(owner);
		base.Activate();
	}

	/// <summary>
	/// Callback given to PopupHookManager. Returning true tells the hook the click was handled, and
	/// the hook then swallows it. While auto-close is suppressed, or when the click is on a
	/// registered handle, the callback returns false and the click passes through.
	/// </summary>
	private bool
		HandleOutsideClick(System.Windows.Forms.Control control, System.Drawing.Point point, nint handle) {
		if(SuppressAutoClose || registeredHandles.ContainsKey(handle))
			return false;

		SetCloseReason(AlignmentMode.AppFocusChange);
		if(hideOnClose)
			HideDropDown();
		else
			base.Close();

		return true;
	}

	/// <summary>
	/// Starts on the preferred side. It flips to the opposite side only when the preferred side
	/// overflows the working area and the flipped side fits, then nudges the form into the area.
	/// Example: below, with anchor Y 900 and bottom 920, height 200 and area 0..1040, the bottom
	/// would be 1120; 900-200=700 fits, so Y becomes 700.
	/// </summary>
	private void
		PositionAtAnchor(System.Drawing.Rectangle anchor, System.Windows.Forms.ToolStripDropDownDirection direction) {
		var bounds = GetAnchoredBounds(anchor, direction, out var below, out var above, out var left, out var right);
		var area = System.Windows.Forms.Screen.GetWorkingArea(bounds);
		if(below) {
			if(bounds.Bottom > area.Bottom && !(anchor.Y - bounds.Height < area.Y))
				bounds.Y = anchor.Y - bounds.Height;
		}
		else if(above) {
			if(bounds.Y < area.Y && !(anchor.Bottom + bounds.Height > area.Bottom))
				bounds.Y = anchor.Bottom;
		}
		else if(left) {
			if(bounds.X < area.X && !(anchor.Right + bounds.Width > area.Right))
				bounds.X = anchor.Right;
		}
		else if(right) {
			if(bounds.Right > area.Right && !(anchor.X - bounds.Width < area.X))
				bounds.X = anchor.X - bounds.Width;
		}

		// Clamps the right edge, then the left, then the bottom, then the top, so a form larger
		// than the area keeps its left and top edges inside. Example: X 1800 with width 300 and
		// area right 1920 gives X 1620.
		bounds.X -= System.Math.Max(0, bounds.Right - area.Right);
		bounds.X += System.Math.Max(0, area.X - bounds.X);
		bounds.Y -= System.Math.Max(0, bounds.Bottom - area.Bottom);
		bounds.Y += System.Math.Max(0, area.Y - bounds.Y);
		base.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
		base.Location = bounds.Location;
	}

	/// <summary>
	/// Keeps the form's Size, sets the position for the direction and sets exactly one of the four
	/// flags. Left and Right line up the form's bottom with the anchor's bottom. BelowRight and any
	/// other unlisted direction place the form below the anchor at its left edge.
	/// </summary>
	private System.Drawing.Rectangle
		GetAnchoredBounds(System.Drawing.Rectangle anchor, System.Windows.Forms.ToolStripDropDownDirection direction, out bool below, out bool above,
			out bool left, out bool right) {
		below = false;
		above = false;
		left = false;
		right = false;
		switch(direction) {
			case System.Windows.Forms.ToolStripDropDownDirection.AboveLeft:
				above = true;
				return new System.Drawing.Rectangle(new System.Drawing.Point(anchor.Right - base.Width, anchor.Y - base.Height), base.Size);

			case System.Windows.Forms.ToolStripDropDownDirection.AboveRight:
				above = true;
				return new System.Drawing.Rectangle(new System.Drawing.Point(anchor.X, anchor.Y - base.Height), base.Size);

			case System.Windows.Forms.ToolStripDropDownDirection.BelowLeft:
				below = true;
				return new System.Drawing.Rectangle(new System.Drawing.Point(anchor.Right - base.Width, anchor.Bottom), base.Size);

			case System.Windows.Forms.ToolStripDropDownDirection.Left:
				left = true;
				return new System.Drawing.Rectangle(new System.Drawing.Point(anchor.X - base.Width, anchor.Bottom - base.Height), base.Size);

			case System.Windows.Forms.ToolStripDropDownDirection.Right:
				right = true;
				return new System.Drawing.Rectangle(new System.Drawing.Point(anchor.Right, anchor.Bottom - base.Height), base.Size);

			default:
				below = true;
				return new System.Drawing.Rectangle(new System.Drawing.Point(anchor.X, anchor.Bottom), base.Size);
		}
	}

	/// <summary>
	/// Centers the form on the anchor, then pins it inside the working area. Because each axis uses
	/// else-if, a form wider or taller than the area is pinned to the area's left or top edge.
	/// Example: an anchor at 100,100 sized 400x300 with a 200x100 form gives location 200,200.
	/// </summary>
	private void
		PositionCentered(System.Drawing.Rectangle anchor) {
		var bounds = new System.Drawing.Rectangle(
			anchor.X + (anchor.Width - base.Width) / 2,
			anchor.Y + (anchor.Height - base.Height) / 2,
			base.Width,
			base.Height);
		var area = System.Windows.Forms.Screen.GetWorkingArea(bounds);
		if(bounds.X < area.X)
			bounds.X = area.X;

		else if(bounds.Right > area.Right)
			bounds.X = area.Right - bounds.Width;

		if(bounds.Y < area.Y)
			bounds.Y = area.Y;

		else if(bounds.Bottom > area.Bottom)
			bounds.Y = area.Bottom - bounds.Height;

		base.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
		base.Location = bounds.Location;
	}

	/// <summary>
	/// Closing and disposing both go through ReleaseAndNotify, so a form that is disposed without
	/// being closed still unregisters and notifies.
	/// </summary>
	protected
		override void OnFormClosed(System.Windows.Forms.FormClosedEventArgs e) {
		base.OnFormClosed(e);
		ReleaseAndNotify();
	}

	protected override void Dispose(bool disposing) {
		if(disposing)
			ReleaseAndNotify();

		base.Dispose(disposing);
	}

	private void
		ReleaseAndNotify() {
		if(released)
			return;

		released = true;
		PopupHookManager.RemovePopup(this);
		OnPageClosed(new PageEventArgs(closeReason));
	}

	protected override void WndProc(ref System.Windows.Forms.Message m) {
		// When the whole application is deactivated, the drop-down closes as it would on an
		// outside click, and the message is not passed to base.
		if(m.Msg == WmActivateApp && m.WParam == System.IntPtr.Zero && !SuppressAutoClose) {
			SetCloseReason(AlignmentMode.AppFocusChange);
			if(hideOnClose)
				HideDropDown();
			else
				base.Close();

			return;
		}

		base.WndProc(ref m);
	}

	protected
		override bool ProcessDialogKey(System.Windows.Forms.Keys keyData) {
		// Escape closes with reason Keyboard, and returning true consumes the key.
		if(keyData == System.Windows.Forms.Keys.Escape && !SuppressAutoClose) {
			SetCloseReason(AlignmentMode.Keyboard);
			if(hideOnClose)
				HideDropDown();
			else
				base.Close();

			return true;
		}

		return base.ProcessDialogKey(keyData);
	}

	/// <summary>
	/// Handlers are kept in the component's Events list under a static key instead of a delegate
	/// field.
	/// </summary>
	public event System.EventHandler<PageEventArgs>
		PageClosed {
			add
				=> base.Events.AddHandler(PageClosedEvent, value);

			remove
				=> base.Events.RemoveHandler(PageClosedEvent, value);
		}

	private static readonly object PageClosedEvent = new object();

	/// <summary>
	/// Reads the combined delegate from Events and calls it synchronously on the calling thread.
	/// </summary>
	protected virtual void
		OnPageClosed(PageEventArgs e) {
		var handler = (System.EventHandler<PageEventArgs>)base.Events[PageClosedEvent];
		if(handler != null)
			handler.Invoke(this, e);
	}
}

internal static partial class
	PopupHookManager {
	/// <summary>
	/// HookProc compares wParam with these ids: mouse activation, plus left, right and middle
	/// button-down in the client and non-client areas.
	/// </summary>
	private const int WmMouseActivate = 0x0021;

	private const int WmNcLButtonDown = 0x00A1;

	private const int WmNcRButtonDown = 0x00A4;

	private const int WmNcMButtonDown = 0x00A7;

	private const int WmLButtonDown = 0x0201;

	private const int WmRButtonDown = 0x0204;

	private const int WmMButtonDown = 0x0207;

	/// <summary>
	/// Open popups, each paired with its outside-click callback. Only the top entry is tested, so
	/// nested popups close innermost first.
	/// </summary>
	private static System.Collections.Generic.Stack<System.Collections.Generic.KeyValuePair<System.Windows.Forms.Control, ChildWindowCallback>>
		popupStack = new();

	private static NativeMethods.HookType
		hookType;

	private static nint
		hookHandle;

	/// <summary>
	/// A negative code passes straight to the next hook. Otherwise a handled outside click yields
	/// 1, which is returned without calling the next hook, so the click is swallowed. Any other
	/// message goes down the hook chain, and the chain's result is returned.
	/// </summary>
	private static nint
		HookProc(int code, nint wParam, nint lParam) {
		nint result = System.IntPtr.Zero;
		if(code >= 0) {
			switch((int)wParam) {
				case WmMouseActivate or WmNcLButtonDown or WmNcRButtonDown or WmNcMButtonDown
					or WmLButtonDown or WmRButtonDown or WmMButtonDown:
					result = HandleMouseMessage(lParam);
					break;
			}
		}

		var next = result;
		if(code < 0 || result == 0)
			next = NativeMethods.CallNextHookEx(hookHandle, code, wParam, lParam);

		return result > 0 ? result : next;
	}

	/// <summary>
	/// Reads a MouseHookStruct from lParam and tests its screen point against a rectangle built
	/// from the control's client origin in screen coordinates and its Size. A missing or disposed
	/// top popup yields 0.
	/// </summary>
	private static nint
		HandleMouseMessage(nint lParam) {
		nint result = System.IntPtr.Zero;
		var info =
			(NativeMethods.MouseHookStruct)System.Runtime.InteropServices.Marshal.PtrToStructure(lParam, typeof(NativeMethods.MouseHookStruct));
		var control = CurrentPopup;
		if(control is not null && !control.IsDisposed) {
			var point = new System.Drawing.Point(info.Pt.X, info.Pt.Y);
			var bounds = new System.Drawing.Rectangle(control.PointToScreen(System.Drawing.Point.Empty), control.Size);
			if(!bounds.Contains(point) && InvokeCurrentCallback(control, point, info.Hwnd))
				result = (nint)1;
		}

		return result;
	}

	private static System.Windows.Forms.Control
		CurrentPopup
		=> popupStack.Count <= 0 ? null : popupStack.Peek().Key;

	/// <summary>
	/// Calls the top entry's callback, checking the stack again so that an empty stack returns
	/// false.
	/// </summary>
	private static bool
		InvokeCurrentCallback(System.Windows.Forms.Control control, System.Drawing.Point point, nint handle) {
		if(popupStack.Count > 0)
			return popupStack.Peek().Value(control, point, handle);

		return false;
	}
}

[System.ComponentModel.Designer("System.ComponentModel.Design.ComponentDesigner, Version=2.0.0.0, PublicKeyToken=b03f5f7f11d50a3a")]
internal
	sealed class UpdateContextMenu2 : System.Windows.Forms.ContextMenuStrip {
	private UpdateViewModel
		viewModel;

	private IUpdateApplication
		application;

	private System.Windows.Forms.ToolStripMenuItem
		startCheckItem;

	private System.Windows.Forms.ToolStripMenuItem
		retryCheckItem;

	private System.Windows.Forms.ToolStripMenuItem
		applyUpdateItem;

	private System.Windows.Forms.ToolStripMenuItem
		cancelItem;

	private System.Windows.Forms.ToolStripMenuItem
		showDetailsItem;

	/// <summary>
	/// Builds five items with captions from resources and sends both check items to one handler.
	/// The closing UpdateItems call gives every Tag a bool before any click can arrive.
	/// </summary>
	public
		UpdateContextMenu2(UpdateViewModel viewModel, IUpdateApplication application) {
		this.viewModel = viewModel;
		this.application = application;
		this.viewModel.PropertyChanged += OnViewModelPropertyChanged;
		startCheckItem = new System.Windows.Forms.ToolStripMenuItem(global::LannoRex.Api.Properties.Resources.cuv);
		retryCheckItem = new System.Windows.Forms.ToolStripMenuItem(global::LannoRex.Api.Properties.Resources.cuw);
		applyUpdateItem = new System.Windows.Forms.ToolStripMenuItem(global::LannoRex.Api.Properties.Resources.cuy);
		cancelItem = new System.Windows.Forms.ToolStripMenuItem(global::LannoRex.Api.Properties.Resources.cuu);
		showDetailsItem = new System.Windows.Forms.ToolStripMenuItem(global::LannoRex.Api.Properties.Resources.cux);
		startCheckItem.Click += OnStartCheckClick;
		retryCheckItem.Click += OnStartCheckClick;
		applyUpdateItem.Click += OnApplyUpdateClick;
		cancelItem.Click += OnCancelClick;
		showDetailsItem.Click += OnShowDetailsClick;
		Items.Add(startCheckItem);
		Items.Add(retryCheckItem);
		Items.Add(applyUpdateItem);
		Items.Add(cancelItem);
		Items.Add(showDetailsItem);
		UpdateItems();
	}

	/// <summary>
	/// Unsubscribes so the view model stops calling into the disposed menu, then clears Items
	/// before disposing each item.
	/// </summary>
	protected override void Dispose(bool disposing) {
		if(disposing) {
			viewModel.PropertyChanged -= OnViewModelPropertyChanged;
			Items.Clear();
			startCheckItem.Dispose();
			retryCheckItem.Dispose();
			applyUpdateItem.Dispose();
			cancelItem.Dispose();
			showDetailsItem.Dispose();
		}

		base.Dispose(disposing);
	}

	private void
		OnViewModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
	{
		UpdateItems();
	}
	/// <summary>
	/// With no Controller, only the details item shows. Otherwise start shows when the state is
	/// Idle, NoUpdateAvailable without an error, or Updating with an error. Retry needs an error
	/// during Checking or Downloading, cancel needs those states without an error, and apply needs
	/// ReadyToApply. Example: Downloading with an error shows only retry and details.
	/// </summary>
	private void
		UpdateItems() {
		if(viewModel.Controller != null) {
			bool visible = viewModel.State == UpdateState2.Idle ||
			               viewModel.LastError == null && viewModel.State == UpdateState2.NoUpdateAvailable ||
			               viewModel.State == UpdateState2.Updating && viewModel.LastError != null;
			// The chained assignment stores the computed bool in Tag, not a value read back from
			// Visible, and the click handlers check that Tag.
			startCheckItem.Tag = startCheckItem.Visible = visible;
			retryCheckItem.Tag = retryCheckItem.Visible = viewModel.LastError != null &&
			                                              (viewModel.State == UpdateState2.Checking || viewModel.State == UpdateState2.Downloading);
			applyUpdateItem.Tag = applyUpdateItem.Visible = viewModel.State == UpdateState2.ReadyToApply;
			cancelItem.Tag = cancelItem.Visible = viewModel.LastError == null &&
			                                        (viewModel.State == UpdateState2.Checking || viewModel.State == UpdateState2.Downloading);
		}
		else {
			startCheckItem.Tag = startCheckItem.Visible = false;
			retryCheckItem.Tag = retryCheckItem.Visible = false;
			applyUpdateItem.Tag = applyUpdateItem.Visible = false;
			cancelItem.Tag = cancelItem.Visible = false;
		}

		showDetailsItem.Tag = showDetailsItem.Visible = true;
	}

	private void
		OnStartCheckClick(object sender, System.EventArgs e) {
		// Start and retry share this handler, so the flag is read from the sender's Tag. A click
		// on an item whose flag is false is ignored.
		if(!(bool)((System.Windows.Forms.ToolStripMenuItem)sender).Tag)
			return;

		application.StartCheck();
	}

	private void
		OnApplyUpdateClick(object sender, System.EventArgs e) {
		if(!(bool)applyUpdateItem.Tag)
			return;

		application.ApplyUpdate();
	}

	private void
		OnCancelClick(object sender, System.EventArgs e) {
		if(!(bool)cancelItem.Tag)
			return;

		application.Cancel();
	}

	private void
		OnShowDetailsClick(object sender, System.EventArgs e) {
		if(!(bool)showDetailsItem.Tag)
			return;

		application.ShowDetails();
	}
}
