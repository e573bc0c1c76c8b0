using System.ComponentModel;
using System.Windows.Forms;

[Designer("System.ComponentModel.Design.ComponentDesigner, Version=2.0.0.0, PublicKeyToken=b03f5f7f11d50a3a")]
internal sealed class UpdateContextMenu : ContextMenuStrip
{
	private UpdateViewModel viewModel;
	private IUpdateApplication application;
	private ToolStripMenuItem applyUpdateItem, retryUpdateItem, closeItem, restartItem, checkItem;
	private LockableItemCollection lockedItems;
	private ToolStripItemCollection baseItems;

	public UpdateContextMenu(UpdateViewModel updater, IUpdateApplication form)
	{
		viewModel = updater;
		application = form;
		viewModel.PropertyChanged += OnViewModelPropertyChanged;

		applyUpdateItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuv);
		retryUpdateItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuw);
		closeItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuy);
		restartItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cuu);
		checkItem = new ToolStripMenuItem(LannoRex.Api.Properties.Resources.cux);
		
		applyUpdateItem.Click += OnApplyUpdateClick;
		retryUpdateItem.Click += OnApplyUpdateClick;
		closeItem.Click += OnCloseClick;
		restartItem.Click += OnRestartClick;
		checkItem.Click += OnCheckClick;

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

	public override ToolStripItemCollection Items
	{
		get
		{
			if (baseItems != null)
				return baseItems;
			if (checkItem != null)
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
		if (lockedItems == null || lockedItems.Count == 0)
		{
			baseItems = base.Items;
			baseItems.Add(applyUpdateItem);
			baseItems.Add(retryUpdateItem);
			baseItems.Add(closeItem);
			baseItems.Add(restartItem);
			baseItems.Add(checkItem);

			if (lockedItems == null)
				lockedItems = new LockableItemCollection(this);
			else
				lockedItems.Unlock();
			lockedItems.Add(applyUpdateItem);
			lockedItems.Add(retryUpdateItem);
			lockedItems.Add(closeItem);
			lockedItems.Add(restartItem);
			lockedItems.Add(checkItem);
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
			applyUpdateItem.Tag = applyUpdateItem.Visible = false;
			retryUpdateItem.Tag = retryUpdateItem.Visible = false;
			closeItem.Tag = closeItem.Visible = false;
			restartItem.Tag = restartItem.Visible = false;
		}
		else
		{
			applyUpdateItem.Tag = applyUpdateItem.Visible = viewModel.State == UpdateState2.Idle || (viewModel.LastError == null && viewModel.State == UpdateState2.NoUpdateAvailable) || (viewModel.State == UpdateState2.Updating && viewModel.LastError != null);
			retryUpdateItem.Tag = retryUpdateItem.Visible = viewModel.LastError != null && (viewModel.State == UpdateState2.Checking || viewModel.State == UpdateState2.Downloading);
			closeItem.Tag = closeItem.Visible = viewModel.State == UpdateState2.ReadyToApply;
			restartItem.Tag = restartItem.Visible = viewModel.LastError == null && (viewModel.State == UpdateState2.Checking || viewModel.State == UpdateState2.Downloading);
		}
		checkItem.Tag = checkItem.Visible = true;
	}

	protected override void SetVisibleCore(bool value)
	{
		if (value)
			_ = Items;
		base.SetVisibleCore(value);
	}

	private void OnApplyUpdateClick(object sender, System.EventArgs e)
	{
		if (!(bool)((ToolStripMenuItem)sender).Tag)
			return;

		application.ApplyUpdate();
	}

	private void OnCloseClick(object sender, System.EventArgs e)
	{
		if (!(bool)closeItem.Tag)
			return;

		application.CloseApplication();
	}

	private void OnRestartClick(object sender, System.EventArgs e)
	{
		if (!(bool)restartItem.Tag)
			return;

		application.RestartApplication();
	}

	private void OnCheckClick(object sender, System.EventArgs e)
	{
		if (!(bool)checkItem.Tag)
			return;

		application.CheckForUpdate();
	}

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
