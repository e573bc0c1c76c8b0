/*
 * Supplies a context menu of five fixed update commands whose visibility follows the view model's
 * state and last error, and which forward clicks to the application interface. Property changes on
 * the view model re-run the visibility rules. Items is overridden to hand out a separate
 * collection that is locked as read-only, and EnsureItems fills both it and the real base
 * collection. Each item's Tag mirrors its Visible flag, and the click handlers check that flag
 * before acting.
 */
using System.ComponentModel;
using System.Windows.Forms;

[Designer("System.ComponentModel.Design.ComponentDesigner, Version=2.0.0.0, PublicKeyToken=b03f5f7f11d50a3a")]
internal sealed class UpdateContextMenu : ContextMenuStrip
{
	private UpdateViewModel viewModel;
	private IUpdateApplication application;
	private ToolStripMenuItem startCheckItem, retryCheckItem, applyUpdateItem, cancelItem, showDetailsItem;
	private LockableItemCollection lockedItems;
	private ToolStripItemCollection baseItems;

	public UpdateContextMenu(UpdateViewModel updater, IUpdateApplication form)
	{
		viewModel = updater;
		application = form;
		// This subscription is removed in Dispose, so that the view model does not keep the menu
		// reachable.
		viewModel.PropertyChanged += OnViewModelPropertyChanged;

		startCheckItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuv);
		retryCheckItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuw);
		applyUpdateItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuy);
		cancelItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuu);
		showDetailsItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cux);
		
		startCheckItem.Click += OnStartCheckClick;
		retryCheckItem.Click += OnStartCheckClick;
		applyUpdateItem.Click += OnApplyUpdateClick;
		cancelItem.Click += OnCancelClick;
		showDetailsItem.Click += OnShowDetailsClick;

		// The items must be added before UpdateItems sets their visibility flags.
		EnsureItems();

		UpdateItems();
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing)
		{
			viewModel.PropertyChanged -= OnViewModelPropertyChanged;
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// While EnsureItems runs, baseItems holds the real collection, so any access made during the
	/// adds gets that collection. Before the item fields are assigned, as can happen during base
	/// construction, an empty locked collection is created; EnsureItems later finds it empty,
	/// unlocks it and fills it.
	/// </summary>
	public override ToolStripItemCollection Items
	{
		get
		{
			if (baseItems != null)
				return baseItems;
			if (showDetailsItem != null)
			{
				EnsureItems();
				return lockedItems;
			}
			if (lockedItems == null)
			{
				baseItems = base.Items;
				lockedItems = new LockableItemCollection(this);
				lockedItems.Lock();
				baseItems = null;
			}
			return lockedItems;
		}
	}

	void EnsureItems()
	{
		// This runs only when the locked collection is missing or empty, so repeated calls do not
		// add the items twice.
		if (lockedItems == null || lockedItems.Count == 0)
		{
			baseItems = base.Items;
			baseItems.Add(startCheckItem);
			baseItems.Add(retryCheckItem);
			baseItems.Add(applyUpdateItem);
			baseItems.Add(cancelItem);
			baseItems.Add(showDetailsItem);

			// The collection reports read-only while locked, so an existing one is unlocked before
			// the adds and locked again afterwards.
			if (lockedItems == null)
				lockedItems = new LockableItemCollection(this);
			else
				lockedItems.Unlock();
			lockedItems.Add(startCheckItem);
			lockedItems.Add(retryCheckItem);
			lockedItems.Add(applyUpdateItem);
			lockedItems.Add(cancelItem);
			lockedItems.Add(showDetailsItem);
			lockedItems.Lock();

			baseItems = null;
		}
	}

	private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
	{
		UpdateItems();
	}

	private void UpdateItems()
	{
		if (viewModel.Controller == null)
		{
			startCheckItem.Tag = startCheckItem.Visible = false;
			retryCheckItem.Tag = retryCheckItem.Visible = false;
			applyUpdateItem.Tag = applyUpdateItem.Visible = false;
			cancelItem.Tag = cancelItem.Visible = false;
		}
		else
		{
			// Example: in state Checking with no error, Cancel shows and Retry hides; once
			// LastError is set, Retry shows and Cancel hides. Without a controller, all four
			// action items are hidden.
			startCheckItem.Tag = startCheckItem.Visible = viewModel.State == UpdateState2.Idle || (viewModel.LastError == null && viewModel.State == UpdateState2.NoUpdateAvailable) || (viewModel.State == UpdateState2.Updating && viewModel.LastError != null);
			retryCheckItem.Tag = retryCheckItem.Visible = viewModel.LastError != null && (viewModel.State == UpdateState2.Checking || viewModel.State == UpdateState2.Downloading);
			applyUpdateItem.Tag = applyUpdateItem.Visible = viewModel.State == UpdateState2.ReadyToApply;
			cancelItem.Tag = cancelItem.Visible = viewModel.LastError == null && (viewModel.State == UpdateState2.Checking || viewModel.State == UpdateState2.Downloading);
		}
		// Show Details stays visible in every state.
		showDetailsItem.Tag = showDetailsItem.Visible = true;
	}

	protected override void SetVisibleCore(bool value)
	{
		if (value)
			_ = Items;
		base.SetVisibleCore(value);
	}

	private void OnStartCheckClick(object sender, System.EventArgs e)
	{
		// The start and retry items share this handler, so the flag is read from the sender and
		// not from a field.
		if (!(bool)((ToolStripMenuItem)sender).Tag)
			return;

		application.StartCheck();
	}

	private void OnApplyUpdateClick(object sender, System.EventArgs e)
	{
		if (!(bool)applyUpdateItem.Tag)
			return;

		application.ApplyUpdate();
	}

	private void OnCancelClick(object sender, System.EventArgs e)
	{
		if (!(bool)cancelItem.Tag)
			return;

		application.Cancel();
	}

	private void OnShowDetailsClick(object sender, System.EventArgs e)
	{
		if (!(bool)showDetailsItem.Tag)
			return;

		application.ShowDetails();
	}

	/// <summary>
	/// IsReadOnly follows the lock flag; the items are not changed otherwise.
	/// </summary>
	private class LockableItemCollection : ToolStripItemCollection
	{
		public LockableItemCollection(ToolStrip owner, params ToolStripItem[] items) : base(owner, items)
		{ }
		private bool locked;

		public void Lock()
		{
			locked = true;
		}

		public void Unlock()
		{
			locked = false;
		}

		public override bool IsReadOnly => locked;
	}
}
