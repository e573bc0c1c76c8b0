/*
 * Turns an UpdateViewModel into a visual update status for a Windows Forms host. It picks frame
 * sets from the state and LastError: small modern images, large classic images, or icons. During a
 * download with known sizes it draws a pie-style progress circle. It also builds long or short
 * status text, measures a preferred size and paints background, border, image, text and focus
 * rectangle. Default artwork loads lazily through the Ensure methods on first use, so no call
 * order is needed. Generated progress images live in three two-slot caches that the Get methods
 * touch only while holding syncLock.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using LannoRex.Api;
using LannoRex.Api.Properties;

/// <summary>
/// One instance holds every colour, font, padding and display setting, plus the lazily created
/// frame sets and progress caches. Rendering reads all of these in place, so a change takes effect
/// on the next DrawItem or MeasurePreferredSize call.
/// </summary>
internal sealed class StatusButton {
	#region Fields

	/// <summary>
	/// Each progress cache remembers only the two most recently generated percentages, so
	/// alternating between two values reuses bitmaps while a third value evicts the oldest.
	/// </summary>
	private const Int32 ProgressCacheSize = 2;
	/// <summary>
	/// Download progress is scaled to this many steps before drawing; for example 512 of 2048 bytes
	/// gives 512 * 100 / 2048 = 25.
	/// </summary>
	private const Int32 ProgressSteps = 100;
	/// <summary>
	/// Pixels between the image slot and the text in DrawItem; the slot's total width is the
	/// content height plus this value.
	/// </summary>
	private const Int32 SeparatorWidth = 2;

	internal static readonly Padding DefaultPadding = new Padding(1);

	/// <summary>
	/// Nine entries, read either as (Int32)UpdateState2 casts or at fixed indexes 6, 7 and 8 by
	/// BuildAltStatusText. The long array on the next line must keep the same order and length.
	/// </summary>
	private static String[] s_shortStatusTexts = new String[] { Resources.ShortStatusText0, Resources.ShortStatusText1, Resources.ShortStatusText2, Resources.ShortStatusText3, Resources.ShortStatusText4, Resources.ShortStatusText5, Resources.ShortStatusText6, Resources.ShortStatusText7, Resources.ShortStatusText8 };
	private static String[] s_longStatusTexts = new String[] { Resources.LongStatusText0, Resources.LongStatusText1, Resources.LongStatusText2, Resources.LongStatusText3, Resources.LongStatusText4, Resources.LongStatusText5, Resources.LongStatusText6, Resources.LongStatusText7, Resources.LongStatusText8 };

	/// <summary>
	/// The Get image and icon methods lock this object while lazy loading runs and the caches are
	/// read, evicted and refilled; since it is internal, other code in the assembly can take the
	/// same lock.
	/// </summary>
	internal readonly Object syncLock = new Object();

	private Color m_backColor;
	private Color m_foreColor;
	private Color m_borderColor;
	private Font m_textFont;
	/// <summary>
	/// True only while m_textFont is the font built in the constructor; the TextFont setter uses it
	/// to decide whether the old font may be disposed.
	/// </summary>
	private Boolean m_ownsTextFont;
	private ControllerDisplayMode m_displayMode = ControllerDisplayMode.ImageAndLongText;
	private BorderStyle m_borderStyle;
	private Padding m_padding;

	/// <summary>
	/// Caller-supplied overrides for the ready and no-update states; null means the lazily loaded
	/// default artwork is used instead.
	/// </summary>
	private FrameSet<Image> m_readyToApplyFrames;
	private FrameSet<Image> m_readyToApplyLargeFrames;
	private FrameSet<Icon> m_readyToApplyIconFrames;
	private String m_readyToApplyCustomText;
	private FrameSet<Image> m_noUpdateSmallFrames;
	private FrameSet<Image> m_noUpdateLargeFrames;
	private FrameSet<Icon> m_noUpdateIconFrames;
	private String m_noUpdateCustomText;

	/// <summary>
	/// Fixed arrays of ProgressCacheSize entries, allocated in the constructor; default entries
	/// have null frames, so lookup and eviction skip them until filled.
	/// </summary>
	private CacheEntry[] m_modernProgressCache;
	private CacheEntry[] m_classicProgressCache;
	private CacheEntry[] m_iconProgressCache;

	/// <summary>
	/// Null until EnsureModernImages runs; m_modernIdleImage is also the flag that marks the whole
	/// modern set as loaded.
	/// </summary>
	private FrameSet<Image> m_modernIdleImage;
	private FrameSet<Image> m_modernCheckingImage;
	private FrameSet<Image> m_modernCheckingErrorImage;
	private FrameSet<Image> m_modernNoUpdateImage;
	private FrameSet<Image> m_modernDownloadWaitingImage;
	private FrameSet<Image> m_modernDownloadErrorImage;
	private FrameSet<Image> m_modernReadyImage;
	private FrameSet<Image> m_modernUpdatingImage;
	private FrameSet<Image> m_modernUpdatingErrorImage;

	private FrameSet<Image> m_classicIdleImage;
	private FrameSet<Image> m_classicCheckingImage;
	private FrameSet<Image> m_classicCheckingErrorImage;
	private FrameSet<Image> m_classicNoUpdateImage;
	private FrameSet<Image> m_classicDownloadWaitingImage;
	private FrameSet<Image> m_classicDownloadErrorImage;
	private FrameSet<Image> m_classicReadyImage;
	private FrameSet<Image> m_classicUpdatingImage;
	private FrameSet<Image> m_classicUpdatingErrorImage;

	private FrameSet<Icon> m_idleIcon;
	private FrameSet<Icon> m_checkingIcon;
	private FrameSet<Icon> m_checkingErrorIcon;
	private FrameSet<Icon> m_noUpdateIcon;
	private FrameSet<Icon> m_downloadWaitingIcon;
	private FrameSet<Icon> m_downloadErrorIcon;
	private FrameSet<Icon> m_readyIcon;
	private FrameSet<Icon> m_updatingIcon;
	private FrameSet<Icon> m_updatingErrorIcon;

	#endregion

	#region Constructors

	/// <summary>
	/// Sets system-colour defaults and a font this instance owns, then allocates the three progress
	/// caches that the progress methods index without null checks.
	/// </summary>
	public StatusButton() {
		m_backColor = SystemColors.Window;
		m_foreColor = SystemColors.WindowText;
		m_borderColor = SystemColors.ActiveBorder;
		m_textFont = new Font("Tahoma", 8.25f);

		m_ownsTextFont = true;
		m_borderStyle = BorderStyle.FixedSingle;

		m_padding = DefaultPadding;

		m_modernProgressCache = new CacheEntry[ProgressCacheSize];
		m_classicProgressCache = new CacheEntry[ProgressCacheSize];
		m_iconProgressCache = new CacheEntry[ProgressCacheSize];
	}

	#endregion

	#region Properties

	public Color BackColor {
		get { return m_backColor; }
		set { m_backColor = value; }
	}

	public Color ForeColor {
		get { return m_foreColor; }
		set { m_foreColor = value; }
	}

	public Color BorderColor {
		get { return m_borderColor; }
		set { m_borderColor = value; }
	}

	/// <summary>
	/// The setter returns early for the same instance so the current font is never disposed while
	/// still in use. Otherwise it disposes the old font only if this instance created it, and then
	/// treats the new font as the caller's to dispose.
	/// </summary>
	public Font TextFont {
		get { return m_textFont; }
		set {
			var changed = m_textFont != value;
			if(!changed)
				return;

			if(m_ownsTextFont)
				m_textFont.Dispose();

			m_textFont = value;

			m_ownsTextFont = false;
		}
	}

	public BorderStyle Border {
		get { return m_borderStyle; }
		set { m_borderStyle = value; }
	}

	public Padding ContentPadding {
		get { return m_padding; }
		set { m_padding = value; }
	}

	public ControllerDisplayMode DisplayMode {
		get { return m_displayMode; }
		set { m_displayMode = value; }
	}

	/// <summary>
	/// Loads the modern set on demand, then prefers the custom override; the classic and icon
	/// variants below follow the same pattern.
	/// </summary>
	public FrameSet<Image> ReadyToApplyFrames {
		get {
			EnsureModernImages();
			return m_readyToApplyFrames ?? m_modernReadyImage;
		}
	}

	public FrameSet<Image> ReadyToApplyLargeFrames {
		get {
			EnsureClassicImages();
			return m_readyToApplyLargeFrames ?? m_classicReadyImage;
		}
	}

	public FrameSet<Icon> ReadyToApplyIconFrames {
		get {
			EnsureIcons();
			return m_readyToApplyIconFrames ?? m_readyIcon;
		}
	}

	/// <summary>
	/// Reads and writes only the override: the getter returns frame 0 of a custom set or null,
	/// never the default artwork. The setter wraps one image in a single-frame set, and null clears
	/// the override.
	/// </summary>
	public Image ReadyToApplyImage {
		get {
			if(m_readyToApplyFrames != null)
				return m_readyToApplyFrames.GetFrame(0);

			return null;
		}
		set {
			if(value != null)
				m_readyToApplyFrames = new FrameSet<Image>(value);
			else
				m_readyToApplyFrames = null;
		}
	}

	public Image ReadyToApplyImageLarge {
		get {
			if(m_readyToApplyLargeFrames != null)
				return m_readyToApplyLargeFrames.GetFrame(0);

			return null;
		}
		set {
			if(value != null)
				m_readyToApplyLargeFrames = new FrameSet<Image>(value);
			else
				m_readyToApplyLargeFrames = null;
		}
	}

	public Icon ReadyToApplyIcon {
		get {
			if(m_readyToApplyIconFrames != null)
				return m_readyToApplyIconFrames.GetFrame(0);

			return null;
		}
		set {
			if(value != null)
				m_readyToApplyIconFrames = new FrameSet<Icon>(value);
			else
				m_readyToApplyIconFrames = null;
		}
	}

	public string ReadyToApplyCustomText {
		get { return m_readyToApplyCustomText; }
		set { m_readyToApplyCustomText = value; }
	}

	public FrameSet<Image> NoUpdateSmallFrames {
		get {
			EnsureModernImages();
			return m_noUpdateSmallFrames ?? m_modernNoUpdateImage;
		}
	}

	public FrameSet<Image> NoUpdateLargeFrames {
		get {
			EnsureClassicImages();
			return m_noUpdateLargeFrames ?? m_classicNoUpdateImage;
		}
	}

	public FrameSet<Icon> NoUpdateIconFrames {
		get {
			EnsureIcons();
			return m_noUpdateIconFrames ?? m_noUpdateIcon;
		}
	}

	public Image NoUpdateImageSmall {
		get {
			if(m_noUpdateSmallFrames != null)
				return m_noUpdateSmallFrames.GetFrame(0);

			return null;
		}
		set {
			if(value != null)
				m_noUpdateSmallFrames = new FrameSet<Image>(value);
			else
				m_noUpdateSmallFrames = null;
		}
	}

	public Image NoUpdateImageLarge {
		get {
			if(m_noUpdateLargeFrames != null)
				return m_noUpdateLargeFrames.GetFrame(0);

			return null;
		}
		set {
			if(value != null)
				m_noUpdateLargeFrames = new FrameSet<Image>(value);
			else
				m_noUpdateLargeFrames = null;
		}
	}

	public Icon NoUpdateIcon {
		get {
			if(m_noUpdateIconFrames != null)
				return m_noUpdateIconFrames.GetFrame(0);

			return null;
		}
		set {
			if(value != null)
				m_noUpdateIconFrames = new FrameSet<Icon>(value);
			else
				m_noUpdateIconFrames = null;
		}
	}

	public string NoUpdateCustomText {
		get { return m_noUpdateCustomText; }
		set { m_noUpdateCustomText = value; }
	}

	#endregion

	#region Methods

	/// <summary>
	/// Right-to-left adds right alignment and RTL reading order; in both directions text is
	/// vertically centred, '&amp;' is drawn literally and overflow ends in an ellipsis.
	/// </summary>
	private static TextFormatFlags GetTextFormatFlags(Boolean rightToLeft) {
		return TextFormatFlags.VerticalCenter | TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis | (rightToLeft ? TextFormatFlags.Right | TextFormatFlags.RightToLeft : TextFormatFlags.Default);
	}

	/// <summary>
	/// Returns the size that fits the widest and tallest status text the current mode can show.
	/// Both fixed border styles add one pixel per side, so 2 in total.
	/// </summary>
	public Size MeasurePreferredSize(Graphics graphics, Boolean rightToLeft) {
		Int32 borderSizes;

		if(m_borderStyle == BorderStyle.FixedSingle)
			borderSizes = 1 + 1;
		else if(m_borderStyle == BorderStyle.Fixed3D)
			borderSizes = 1 + 1;
		else
			borderSizes = 0;

		// The image-only size is a 16-pixel square plus padding and border; with DefaultPadding
		// and FixedSingle it is 16 + 2 + 2 = 20 by 20.
		if(m_displayMode == ControllerDisplayMode.ImageOnly)
			return new Size(16 + m_padding.Horizontal + borderSizes, 16 + m_padding.Vertical + borderSizes);

		// The table is cloned so that writing custom texts into it does not change the shared
		// static arrays used by the text builders.
		var strings = m_displayMode == ControllerDisplayMode.LongTextAndTimer || m_displayMode == ControllerDisplayMode.LongTextOnly ? (String[])s_longStatusTexts.Clone() : (String[])s_shortStatusTexts.Clone();

		// Index 7 is overwritten as well because BuildStatusText returns entry 7 for ReadyToApply
		// when showStateText is true, so the custom text must be measured in both slots.
		if(!String.IsNullOrEmpty(m_readyToApplyCustomText))
			strings[(Int32)UpdateState2.ReadyToApply] = strings[7] = m_readyToApplyCustomText;

		if(!String.IsNullOrEmpty(m_noUpdateCustomText))
			strings[(Int32)UpdateState2.NoUpdateAvailable] = m_noUpdateCustomText;

		// Height starts at 16 so that even short text never makes the control smaller than the
		// 16-pixel image.
		Int32 width = 0;
		Int32 height = 16;
		foreach(var text in strings) {
			// Each text is measured with an effectively unlimited size, so no ellipsis or wrapping
			// shrinks the result.
			var size = TextRenderer.MeasureText(graphics, text, TextFont, new Size(Int32.MaxValue, Int32.MaxValue), GetTextFormatFlags(rightToLeft));
			if(size.Height > height)
				height = size.Height;

			if(size.Width > width)
				width = size.Width;
		}

		// Timer modes also draw the image and a separator beside the text; this adds 2 pixels of
		// separator and 16 of image.
		if(m_displayMode == ControllerDisplayMode.LongTextAndTimer || m_displayMode == ControllerDisplayMode.ShortTextAndTimer) {
			width += 2 + 16; // separator and image
		}

		return new Size(width + m_padding.Horizontal + borderSizes, height + m_padding.Vertical + borderSizes);
	}

	/// <summary>
	/// For an error-free download this always returns the waiting animation, never a progress
	/// circle; every other case goes to GetClassicStateImage.
	/// </summary>
	public FrameSet<Image> GetClassicImage(UpdateViewModel info) {
		lock(syncLock) {
			EnsureClassicImages();

			if(info.State == UpdateState2.Downloading && info.LastError == null)
				return m_classicDownloadWaitingImage;

			return GetClassicStateImage(info);
		}
	}

	/// <summary>
	/// Maps the state to the large classic frame set; an error state selects the matching error
	/// image, and any state not listed below falls through to the idle image.
	/// </summary>
	public FrameSet<Image> GetClassicStateImage(UpdateViewModel info) {
		lock(syncLock) {
			EnsureClassicImages();

			if(info.State == UpdateState2.Checking) {
				if(info.LastError != null)
					return m_classicCheckingErrorImage;

				return m_classicCheckingImage;
			} else if(info.State == UpdateState2.Downloading) {
				if(info.LastError != null)
					return m_classicDownloadErrorImage;

				// Without a current update or non-zero byte counts no percentage can be computed,
				// and the zero check also prevents division by zero.
				if(info.CurrentUpdate == null || info.TotalBytes == 0 || info.DownloadedBytes == 0)
					return m_classicDownloadWaitingImage;

				// The result is clamped to 0..100, so at 100 CreateProgressArc draws a full closed
				// ellipse; the new FrameSet wraps a bitmap the cache still owns.
				var progress = (Int32)Math.Min((Int64)ProgressSteps, Math.Max(0L, info.DownloadedBytes * ProgressSteps / info.TotalBytes));
				return new FrameSet<Image>(GetClassicProgressBitmap(progress));
			} else if(info.State == UpdateState2.NoUpdateAvailable)
				return NoUpdateLargeFrames;
			else if(info.State == UpdateState2.ReadyToApply)
				return ReadyToApplyLargeFrames;
			else if(info.State == UpdateState2.Updating) {
				if(info.LastError != null)
					return m_classicUpdatingErrorImage;

				return m_classicUpdatingImage;
			} else
				return m_classicIdleImage;
		}
	}

	/// <summary>
	/// Returns the cached bitmap for this percentage if present. Otherwise it disposes slot 0,
	/// shifts the rest left and stores a new bitmap in the last slot. A bitmap handed out earlier
	/// is therefore disposed once two newer percentages have been generated.
	/// </summary>
	private Bitmap GetClassicProgressBitmap(Int32 percentage) {
		for(var i = 0; i < m_classicProgressCache.Length; i++) {
			var frame = m_classicProgressCache[i];
			if(frame.BitmapFrame != null && frame.Percent == percentage)
				return m_classicProgressCache[i].BitmapFrame;
		}

		// Free the first one
		if(m_classicProgressCache[0].BitmapFrame != null)
			m_classicProgressCache[0].BitmapFrame.Dispose();

		// Shift left
		for(var i = 1; i < m_classicProgressCache.Length; i++)
			m_classicProgressCache[i - 1] = m_classicProgressCache[i];

		// The circle takes its size from the first waiting frame, which holds only because every
		// caller has run EnsureClassicImages. percentage * 100 / ProgressSteps maps steps to
		// percent; with 100 steps, 37 stays 37.
		var bitmap = CreateProgressImage(m_classicDownloadWaitingImage.GetFrame(0).Width, m_classicDownloadWaitingImage.GetFrame(0).Height, percentage * 100 / ProgressSteps, true);

		m_classicProgressCache[m_classicProgressCache.Length - 1] = new CacheEntry(percentage, bitmap);

		return bitmap;
	}

	/// <summary>
	/// Lazy loader guarded by the idle field; later calls return at once.
	/// </summary>
	private void EnsureClassicImages() {
		if(m_classicIdleImage != null)
			return;

		m_classicIdleImage = new FrameSet<Image>(Resources.ClassicIdle);
		// The checking animation lists frame 4 twice, so it has five entries and the last frame is
		// shown for two slots.
		m_classicCheckingImage = new FrameSet<Image>(new Image[] { Resources.ClassicChecking1, Resources.ClassicChecking2, Resources.ClassicChecking3, Resources.ClassicChecking4, Resources.ClassicChecking4 }, 200);
		m_classicCheckingErrorImage = new FrameSet<Image>(Resources.ClassicCheckingError);
		m_classicNoUpdateImage = new FrameSet<Image>(Resources.ClassicNoUpdate);
		m_classicDownloadWaitingImage = new FrameSet<Image>(new Image[] { Resources.ClassicWaiting1, Resources.ClassicWaiting2, Resources.ClassicWaiting3, Resources.ClassicWaiting4, Resources.ClassicWaiting5, Resources.ClassicWaiting6, Resources.ClassicWaiting7, Resources.ClassicWaiting8, Resources.ClassicWaiting9, Resources.ClassicWaiting10, Resources.ClassicWaiting11, Resources.ClassicWaiting12 }, 10);
		m_classicDownloadErrorImage = new FrameSet<Image>(Resources.ClassicDownloadError);
		m_classicReadyImage = new FrameSet<Image>(Resources.ClassicReady);
		// The updating state reuses the ready artwork; only its error variant has its own
		// resource.
		m_classicUpdatingImage = new FrameSet<Image>(Resources.ClassicReady);
		m_classicUpdatingErrorImage = new FrameSet<Image>(Resources.ClassicUpdatingError);
	}

	/// <summary>
	/// Works like GetClassicStateImage for the small modern artwork, and shows a progress circle
	/// directly for any error-free download with known sizes.
	/// </summary>
	public FrameSet<Image> GetModernImage(UpdateViewModel info) {
		lock(syncLock) {
			EnsureModernImages();

			if(info.State == UpdateState2.Checking) {
				if(info.LastError != null)
					return m_modernCheckingErrorImage;

				return m_modernCheckingImage;
			} else if(info.State == UpdateState2.Downloading) {
				if(info.LastError != null)
					return m_modernDownloadErrorImage;

				if(info.CurrentUpdate == null || info.TotalBytes == 0 || info.DownloadedBytes == 0)
					return m_modernDownloadWaitingImage;

				// Unlike the classic and icon paths, the clamp tops out at 99, so the modern
				// circle never reaches the closed full-ellipse branch of CreateProgressArc.
				var progress = (Int32)Math.Min(ProgressSteps - 1L, Math.Max(0L, info.DownloadedBytes * ProgressSteps / info.TotalBytes));
				return new FrameSet<Image>(GetModernProgressBitmap(progress));
			} else if(info.State == UpdateState2.NoUpdateAvailable)
				return NoUpdateSmallFrames;
			else if(info.State == UpdateState2.ReadyToApply)
				return ReadyToApplyFrames;
			else if(info.State == UpdateState2.Updating) {
				if(info.LastError != null)
					return m_modernUpdatingErrorImage;

				return m_modernUpdatingImage;
			} else
				return m_modernIdleImage;
		}
	}

	/// <summary>
	/// Same two-slot cache rules as GetClassicProgressBitmap, applied to m_modernProgressCache and
	/// sized from the first modern waiting frame.
	/// </summary>
	private Bitmap GetModernProgressBitmap(Int32 percentage) {
		for(var i = 0; i < m_modernProgressCache.Length; i++) {
			var frame = m_modernProgressCache[i];
			if(frame.BitmapFrame != null && frame.Percent == percentage)
				return m_modernProgressCache[i].BitmapFrame;
		}

		// Free the first one
		if(m_modernProgressCache[0].BitmapFrame != null)
			m_modernProgressCache[0].BitmapFrame.Dispose();

		// Shift left
		for(var i = 1; i < m_modernProgressCache.Length; i++)
			m_modernProgressCache[i - 1] = m_modernProgressCache[i];

		var bitmap = CreateProgressImage(m_modernDownloadWaitingImage.GetFrame(0).Width, m_modernDownloadWaitingImage.GetFrame(0).Height, percentage * 100 / ProgressSteps, true);

		m_modernProgressCache[m_modernProgressCache.Length - 1] = new CacheEntry(percentage, bitmap);

		return bitmap;
	}

	private void EnsureModernImages() {
		if(m_modernIdleImage != null)
			return;

		m_modernIdleImage = new FrameSet<Image>(Resources.ModernIdle);
		m_modernCheckingImage = new FrameSet<Image>(new Image[] { Resources.ModernChecking1, Resources.ModernChecking2, Resources.ModernChecking3, Resources.ModernChecking4, Resources.ModernChecking4 }, 200);
		m_modernCheckingErrorImage = new FrameSet<Image>(Resources.ModernCheckingError);
		m_modernNoUpdateImage = new FrameSet<Image>(Resources.ModernNoUpdate);
		m_modernDownloadWaitingImage = new FrameSet<Image>(new Image[] { Resources.ModernWaiting1, Resources.ModernWaiting2, Resources.ModernWaiting3, Resources.ModernWaiting4, Resources.ModernWaiting5, Resources.ModernWaiting6, Resources.ModernWaiting7, Resources.ModernWaiting8, Resources.ModernWaiting9, Resources.ModernWaiting10, Resources.ModernWaiting11, Resources.ModernWaiting12 }, 10);
		m_modernDownloadErrorImage = new FrameSet<Image>(Resources.ModernDownloadError);
		m_modernReadyImage = new FrameSet<Image>(Resources.ModernReady);
		m_modernUpdatingImage = new FrameSet<Image>(Resources.ModernReady);
		m_modernUpdatingErrorImage = new FrameSet<Image>(Resources.ModernUpdatingError);
	}

	/// <summary>
	/// Icon counterpart of GetClassicStateImage with the same state and error rules; here an
	/// error-free download with known sizes gets a progress icon.
	/// </summary>
	public FrameSet<Icon> GetClassicIcon(UpdateViewModel info) {
		lock(syncLock) {
			EnsureIcons();

			if(info.State == UpdateState2.Checking) {
				if(info.LastError != null)
					return m_checkingErrorIcon;

				return m_checkingIcon;
			} else if(info.State == UpdateState2.Downloading) {
				if(info.LastError != null)
					return m_downloadErrorIcon;

				if(info.CurrentUpdate == null || info.TotalBytes == 0 || info.DownloadedBytes == 0)
					return m_downloadWaitingIcon;

				// Clamped to 0..100 as on the classic path; the icon is owned by
				// m_iconProgressCache.
				var progress = (Int32)Math.Min((Int64)ProgressSteps, Math.Max(0L, info.DownloadedBytes * ProgressSteps / info.TotalBytes));
				return new FrameSet<Icon>(GetProgressIcon(progress));
			} else if(info.State == UpdateState2.NoUpdateAvailable)
				return NoUpdateIconFrames;
			else if(info.State == UpdateState2.ReadyToApply)
				return ReadyToApplyIconFrames;
			else if(info.State == UpdateState2.Updating) {
				if(info.LastError != null)
					return m_updatingErrorIcon;

				return m_updatingIcon;
			} else
				return m_idleIcon;
		}
	}

	/// <summary>
	/// Same cache lookup and eviction as the bitmap caches, but entries hold Icons. A new entry is
	/// drawn without smoothing and its alpha is forced to fully clear or fully opaque before
	/// conversion to an icon.
	/// </summary>
	private Icon GetProgressIcon(Int32 percentage) {
		for(var i = 0; i < m_iconProgressCache.Length; i++)
			if(m_iconProgressCache[i].IconFrame != null && m_iconProgressCache[i].Percent == percentage)
				return m_iconProgressCache[i].IconFrame;

		// Free the first one
		if(m_iconProgressCache[0].IconFrame != null)
			m_iconProgressCache[0].IconFrame.Dispose();

		// Shift left
		for(var i = 1; i < m_iconProgressCache.Length; i++)
			m_iconProgressCache[i - 1] = m_iconProgressCache[i];

		// The checking-error icon fixes the size, so EnsureIcons must already have run, as
		// GetClassicIcon ensures. The bitmap is disposed at the end of the using block after the
		// icon has been created from it.
		using(var bitmap = CreateProgressImage(m_checkingErrorIcon.GetFrame(0).Width, m_checkingErrorIcon.GetFrame(0).Height, percentage * 100 / ProgressSteps, false)) {
			BitmapData data = null;
			try {
				// 32bpp ARGB locks four bytes per pixel in B, G, R, A order, so offsets 0, 1, 2
				// and 3 below are blue, green, red and alpha.
				data = bitmap.LockBits(new Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
				var ptr = data.Scan0;
				for(var y = 0; y < data.Height; y++) {
					for(var x = 0; x < data.Width; x++) {
						// Only the column offset is computed here; the row is chosen by advancing
						// ptr by Stride after each row.
						Int32 ptrOffset = x * 4;
						var a = Marshal.ReadByte(ptr, ptrOffset + 3);
						// Pixels with alpha below 40 become fully transparent; pixels at 255 stay
						// as they are.
						if(a < 40)
							Marshal.WriteByte(ptr, ptrOffset + 3, 0);
						else if(a < byte.MaxValue) {
							// Partly transparent pixels become opaque, and each colour channel
							// moves toward white in proportion to how transparent the pixel was.
							Marshal.WriteByte(ptr, ptrOffset + 3, byte.MaxValue);

							var remainder = byte.MaxValue - a;

							var r = Marshal.ReadByte(ptr, ptrOffset + 2);
							// Integer arithmetic; for example alpha 200 gives remainder 55, and
							// red 100 becomes 100 + 155 * 55 / 255 = 100 + 33 = 133.
							r = (byte)(r + (byte.MaxValue - r) * remainder / byte.MaxValue);
							Marshal.WriteByte(ptr, ptrOffset + 2, r);

							var gr = Marshal.ReadByte(ptr, ptrOffset + 1);
							gr = (byte)(gr + (byte.MaxValue - gr) * remainder / byte.MaxValue);
							Marshal.WriteByte(ptr, ptrOffset + 1, gr);

							var b = Marshal.ReadByte(ptr, ptrOffset + 0);
							b = (byte)(b + (byte.MaxValue - b) * remainder / byte.MaxValue);
							Marshal.WriteByte(ptr, ptrOffset + 0, b);
						}
					}

					// Moves ptr to the next row by adding Stride, using 32-bit or 64-bit pointer
					// arithmetic to match the process word size.
					if(IntPtr.Size == 4) {
						var ptr32 = ptr.ToInt32();
						ptr32 += data.Stride;
						ptr = new IntPtr(ptr32);
					} else {
						var ptr64 = ptr.ToInt64();
						ptr64 += data.Stride;
						ptr = new IntPtr(ptr64);
					}
				}
			} finally {
				// The bits are unlocked even if a read or write throws; data stays null if
				// LockBits itself fails.
				if(data != null)
					bitmap.UnlockBits(data);
			}

			var icon = Icon.FromHandle(bitmap.GetHicon());

			// The evicted slot was already freed above, so the last slot can be overwritten.
			m_iconProgressCache[m_iconProgressCache.Length - 1] = new CacheEntry(percentage, icon);

			return icon;
		}
	}

	/// <summary>
	/// Lazy icon loader guarded by m_idleIcon; as with the image sets, updating reuses the ready
	/// icon.
	/// </summary>
	private void EnsureIcons() {
		if(m_idleIcon != null)
			return;

		m_idleIcon = new FrameSet<Icon>(Resources.IconIdle);
		m_checkingIcon = new FrameSet<Icon>(new Icon[] { Resources.IconChecking1, Resources.IconChecking2, Resources.IconChecking3, Resources.IconChecking4, Resources.IconChecking5 }, 200);
		m_checkingErrorIcon = new FrameSet<Icon>(Resources.IconCheckingError);
		m_noUpdateIcon = new FrameSet<Icon>(Resources.IconNoUpdate);
		m_downloadWaitingIcon = new FrameSet<Icon>(new Icon[] { Resources.IconWaiting1, Resources.IconWaiting2, Resources.IconWaiting3, Resources.IconWaiting4, Resources.IconWaiting5, Resources.IconWaiting6, Resources.IconWaiting7, Resources.IconWaiting8, Resources.IconWaiting9, Resources.IconWaiting10, Resources.IconWaiting11, Resources.IconWaiting12 }, 10);
		m_downloadErrorIcon = new FrameSet<Icon>(Resources.IconDownloadError);
		m_readyIcon = new FrameSet<Icon>(Resources.IconReady);
		m_updatingIcon = new FrameSet<Icon>(Resources.IconReady);
		m_updatingErrorIcon = new FrameSet<Icon>(Resources.IconUpdatingError);
	}

	/// <summary>
	/// Draws a gradient-filled ellipse with a progress sector filled by a path gradient, then
	/// outlines both in grey. The caller owns the returned bitmap; smoothing is turned off on the
	/// icon path, whose pixels are then thresholded.
	/// </summary>
	private static Bitmap CreateProgressImage(Int32 width, Int32 height, Int32 percent, Boolean smoothing) {
		// Clamps the input so that CreateProgressArc only ever receives 0..100.
		percent = Math.Min(100, Math.Max(0, percent));

		const Single penWidth = 1F;

		var a = (Single)width;
		var b = (Single)height;

		// Inset by half the pen width so the one-pixel outline stays inside the bitmap.
		var circleOffset = (penWidth / 2F);

		var bitmap = new Bitmap(width, height, PixelFormat.Format32bppArgb);

		using(var g = Graphics.FromImage(bitmap)) {
			if(smoothing) {
				g.SmoothingMode = SmoothingMode.HighQuality;
				g.InterpolationMode = InterpolationMode.HighQualityBicubic;
				g.PixelOffsetMode = PixelOffsetMode.HighQuality;
			} else {
				g.SmoothingMode = SmoothingMode.None;
				g.InterpolationMode = InterpolationMode.NearestNeighbor;
				g.PixelOffsetMode = PixelOffsetMode.Half;
			}

			// The ellipse is filled with this diagonal brush running from the top-left to the
			// bottom-right corner.
			using(var gradientBrush = new LinearGradientBrush(new RectangleF(0f, 0f, a, b), Color.White, Color.White, LinearGradientMode.ForwardDiagonal)) {
				var colorBlend = new ColorBlend(3);
				colorBlend.Colors[0] = Color.FromArgb(214, 214, 214);
				colorBlend.Colors[1] = Color.White;
				colorBlend.Colors[2] = Color.FromArgb(193, 193, 193);
				colorBlend.Positions[0] = 0F;
				colorBlend.Positions[1] = 0.5F;
				colorBlend.Positions[2] = 1F;

				g.FillEllipse(gradientBrush, circleOffset, circleOffset, a - penWidth, b - penWidth);
			}

			using(var progressGraphicsPath = CreateProgressArc(penWidth, a, b, percent)) {
				// At zero percent nothing is filled, and only the outline and the degenerate
				// zero-sweep path are drawn.
				if(percent > 0) { // smooth 2D filling inside of arc
					using(var mask = new GraphicsPath()) {
						mask.AddEllipse(circleOffset, circleOffset, a - penWidth, b - penWidth);

						using(var fillGradientBrush = new PathGradientBrush(mask)) {
							// The brush's boundary is the full ellipse while only the progress
							// sector is filled, so each partial sector shows part of the same
							// gradient. The centre point sits toward the top-left, which offsets
							// the highlight.
							fillGradientBrush.CenterPoint = new PointF((a - penWidth) * 0.25f, (b - penWidth) * 0.25f);
							fillGradientBrush.SurroundColors = new Color[] { Color.Green };
							fillGradientBrush.CenterColor = Color.FromArgb(240, 255, 255, 255);

							// Factor 0 at position 0 keeps the surround colour at the ellipse edge
							// and ramps to the centre colour by 0.8 of the distance toward the
							// centre point.
							var blend = new Blend(3);
							blend.Factors[0] = 0F;
							blend.Factors[1] = 1F;
							blend.Factors[2] = 1F;
							blend.Positions[0] = 0f;
							blend.Positions[1] = 0.8f;
							blend.Positions[2] = 1f;

							fillGradientBrush.Blend = blend;

							g.FillPath(fillGradientBrush, progressGraphicsPath);
						}
					}
				}

				// The outer outline is drawn after the fills so they cannot cover it.
				using(var pen = new Pen(Color.FromArgb(141, 141, 141))) {
					g.DrawEllipse(pen, circleOffset, circleOffset, a - penWidth, b - penWidth);
				}

				using(var pen = new Pen(Color.FromArgb(141, 141, 141))) {
					g.DrawPath(pen, progressGraphicsPath);
				}
			}
		}
		return bitmap;
	}

	/// <summary>
	/// Builds the filled sector that shows progress: a clockwise arc starting at 12 o'clock, then
	/// lines back through the centre to the top. The caller must dispose the returned path.
	/// </summary>
	private static GraphicsPath CreateProgressArc(Single penWidth, Single a, Single b, Single progressPercent) {
		var offset = penWidth / 2f;
		var a2 = a / 2F;
		var b2 = b / 2F;

		var progressPath = new GraphicsPath();

		var topMiddlePoint = new PointF(a2 + offset, offset);
		var centerPoint = new PointF(a2 + offset, b2 + offset);

		// At 100 or more the sector is the whole ellipse, with no radial lines.
		if(progressPercent >= 100)
			progressPath.AddEllipse(offset, offset, a - penWidth, b - penWidth);
		else {
			// Converts percent to the end angle, measured from 3 o'clock with -90 at the top. For
			// example 25 percent gives 25 / 100 * 360 - 90 = 0, which is 3 o'clock.
			var arcDegrees = (progressPercent / 100f) * 360f - 90f;
			var angle = arcDegrees / 180f * (Single)Math.PI;

			// The point where the arc ends, used as the start of the line back to the centre; at 0
			// degrees it lies at the right edge of the half-width radius.
			var intersection = new PointF(a2 * (Single)Math.Cos(angle) + a2 + offset, b2 * (Single)Math.Sin(angle) + b2 + offset);

			// Starts at -90 (top) and sweeps arcDegrees + 90, which is the percentage times 3.6;
			// 25 percent sweeps 90 degrees.
			progressPath.AddArc(offset, offset,
			  a - penWidth,
			  b - penWidth,
			  -90, arcDegrees + 90);

			// These two lines close the sector through the centre, so FillPath produces a pie
			// slice rather than a thin crescent.
			progressPath.AddLine(intersection, centerPoint);
			progressPath.AddLine(centerPoint, topMiddlePoint);
			progressPath.CloseFigure();
		}
		return progressPath;
	}

	/// <summary>
	/// Long-text variant using this instance's custom ready and no-update texts.
	/// </summary>
	public String GetStatusText(UpdateViewModel info, Boolean showStateText) {
		return BuildStatusText(info, showStateText, ReadyToApplyCustomText, NoUpdateCustomText);
	}

	/// <summary>
	/// Precedence: the custom ready text, then the custom no-update text, then, when showStateText
	/// is set, error (entry 8), ReadyToApply (entry 7) and Idle (entry 6). All remaining cases
	/// index the long table by the state value. An error never replaces a non-empty custom text.
	/// </summary>
	public static String BuildStatusText(UpdateViewModel info, Boolean showStateText, String readyToApplyText, String noUpdateAvailableText) {
		var status = info.State;

		if(status == UpdateState2.ReadyToApply && !String.IsNullOrEmpty(readyToApplyText))
			return readyToApplyText;

		if(info.State == UpdateState2.NoUpdateAvailable && !String.IsNullOrEmpty(noUpdateAvailableText))
			return noUpdateAvailableText;

		if(showStateText) {
			if(info.LastError != null)
				return s_longStatusTexts[8];

			if(info.State == UpdateState2.ReadyToApply)
				return s_longStatusTexts[7];

			if(info.State == UpdateState2.Idle)
				return s_longStatusTexts[6];
		}

		// The state's integer value is used directly as an index, so every state value must be
		// below the table's nine entries.
		return s_longStatusTexts[(Int32)info.State];
	}

	public String GetAltStatusText(UpdateViewModel info, Boolean showStateText) {
		return BuildAltStatusText(info, showStateText, ReadyToApplyCustomText, NoUpdateCustomText);
	}

	/// <summary>
	/// Same precedence and index rules as BuildStatusText, applied to the short table.
	/// </summary>
	public static String BuildAltStatusText(UpdateViewModel info, Boolean showStateText, String readyToApplyText, String noUpdateAvailableText) {
		var status = info.State;

		if(status == UpdateState2.ReadyToApply && !String.IsNullOrEmpty(readyToApplyText))
			return readyToApplyText;

		if(info.State == UpdateState2.NoUpdateAvailable && !String.IsNullOrEmpty(noUpdateAvailableText))
			return noUpdateAvailableText;

		if(showStateText) {
			if(info.LastError != null)
				return s_shortStatusTexts[8];

			if(info.State == UpdateState2.ReadyToApply)
				return s_shortStatusTexts[7];

			if(info.State == UpdateState2.Idle)
				return s_shortStatusTexts[6];
		}

		return s_shortStatusTexts[(Int32)info.State];
	}

	/// <summary>
	/// Paints in a fixed order: background, border, then clipped content, then the focus rectangle.
	/// The image comes from the carousel's current frame, so the caller decides which frame set and
	/// animation step is shown.
	/// </summary>
	public void DrawItem(UpdateViewModel info, Graphics graphics, Carousel<Image> carousel, Rectangle bounds, Boolean enabled, Boolean focused, Boolean selected, Boolean hovered, Boolean rightToLeft) {
		// An empty rectangle is skipped entirely.
		if(bounds.Width == 0 || bounds.Height == 0)
			return;

		// Selection blends 100 units of the highlight colour and hover blends 40 units; a disabled
		// item always keeps the plain back colour.
		var bgColor = enabled && selected ? IconRenderer.BlendColors(m_backColor, SystemColors.Highlight, 100) : enabled && hovered ? IconRenderer.BlendColors(m_backColor, SystemColors.Highlight, 40) : m_backColor;

		using(var bgBrush = new SolidBrush(bgColor))
			graphics.FillRectangle(bgBrush, bounds);

		Int32 borderWidth;
		if(m_borderStyle == BorderStyle.FixedSingle) {
			ControlPaint.DrawBorder(graphics, bounds, m_borderColor, ButtonBorderStyle.Solid);
			borderWidth = 1;
		} else if(m_borderStyle == BorderStyle.Fixed3D) {
			ControlPaint.DrawBorder3D(graphics, bounds, Border3DStyle.SunkenOuter);
			borderWidth = 1;
		} else
			borderWidth = 0;

		// The clip and smoothing changes below are undone in finally, so the focus rectangle and
		// later drawing by the caller are not clipped.
		var graphicsState = graphics.Save();
		try {
			// The content height is the bounds minus borders on both sides and vertical padding,
			// and it also sets the image height and the width of the image slot.
			var height = bounds.Height - borderWidth * 2 - m_padding.Vertical;
			graphics.SetClip(new Rectangle(bounds.X + borderWidth + m_padding.Left, bounds.Y + borderWidth + m_padding.Top, bounds.Width - borderWidth * 2 - m_padding.Horizontal, height));

			// Image sits before a separator
			Int32 imageWidthAndSeparator;

			// ImageOnly also reserves an image slot, so its width includes SeparatorWidth even
			// though no text follows.
			if(m_displayMode == ControllerDisplayMode.LongTextAndTimer || m_displayMode == ControllerDisplayMode.ShortTextAndTimer || m_displayMode == ControllerDisplayMode.ImageOnly) { // includes separator
				imageWidthAndSeparator = height + SeparatorWidth;

				var image = carousel.CurrentFrame;

				// The source rectangle uses the frame's own width but the content height, so the
				// image is cropped or stretched vertically to fit rather than scaled as a whole.
				var imagesize = new Rectangle(0, 0, image.Width, height);
				Rectangle imageBounds;
				// In right-to-left layout the image sits against the right padding instead of the
				// left.
				if(!rightToLeft)
					imageBounds = new Rectangle(bounds.X + borderWidth + m_padding.Left, bounds.Y + borderWidth + m_padding.Top, imagesize.Width, imagesize.Height);
				else
					imageBounds = new Rectangle(bounds.Right - borderWidth - m_padding.Right - imagesize.Width, bounds.Y + borderWidth + m_padding.Top, imagesize.Width, imagesize.Height);

				graphics.SmoothingMode = SmoothingMode.HighQuality;

				// Disabled items are drawn through a colour matrix that replaces each colour
				// channel with the weighted sum 0.3 R + 0.59 G + 0.11 B and keeps alpha, giving a
				// greyscale image.
				if(enabled)
					graphics.DrawImage(image, imageBounds, imagesize.X, imagesize.Y, imagesize.Width, imagesize.Height, GraphicsUnit.Pixel);
				else {
					var m = new ColorMatrix(new Single[][] {
					new Single[] { .3f, .3f, .3f, 0, 0 },
					new Single[] { .59f, .59f, .59f, 0, 0 },
					new Single[] { .11f, .11f, .11f, 0, 0 },
					new Single[] { 0, 0, 0, 1, 0 },
					new Single[] { 0, 0, 0, 0, 1 } });

					using(var attr = new ImageAttributes()) {
						attr.SetColorMatrix(m);
						graphics.DrawImage(image, imageBounds, imagesize.X, imagesize.Y, imagesize.Width, imagesize.Height, GraphicsUnit.Pixel, attr);
					}
				}
			} else
				imageWidthAndSeparator = 0;

			// Timer modes and LongTextOnly take the long text with showStateText on; every other
			// text mode takes the short text.
			if(m_displayMode != ControllerDisplayMode.ImageOnly) {
				String text;
				if(m_displayMode == ControllerDisplayMode.LongTextAndTimer || m_displayMode == ControllerDisplayMode.LongTextOnly)
					text = GetStatusText(info, true);
				else
					text = GetAltStatusText(info, true);

				// Disabled text uses the system grey text colour instead of ForeColor.
				var color = enabled ? ForeColor : SystemColors.GrayText;

				// Left to right, the text starts after the image slot; right to left, it starts at
				// the left padding and its width shrinks by the image slot instead.
				if(!rightToLeft) {
					var secondStart = bounds.X + borderWidth + m_padding.Left + imageWidthAndSeparator;
					TextRenderer.DrawText(graphics, text, TextFont, new Rectangle(secondStart, bounds.Y + borderWidth + m_padding.Top, bounds.Right - borderWidth - m_padding.Right - secondStart, height), color, GetTextFormatFlags(rightToLeft));
				} else {
					var secondStart = bounds.X + borderWidth + m_padding.Left;
					TextRenderer.DrawText(graphics, text, TextFont, new Rectangle(secondStart, bounds.Y + borderWidth + m_padding.Top, bounds.Right - borderWidth - m_padding.Right - secondStart - imageWidthAndSeparator, height), color, GetTextFormatFlags(rightToLeft));
				}
			}
		} finally {
			graphics.Restore(graphicsState);
		}

		// The focus rectangle is inset 2 pixels from the top-left corner of the graphics surface
		// rather than from bounds.X and bounds.Y, and is drawn after the state is restored so the
		// content clip does not cut it.
		if(focused)
			ControlPaint.DrawFocusRectangle(graphics, new Rectangle(2, 2, bounds.Width - 4, bounds.Height - 4));
	}

	#endregion

	#region Structs

	/// <summary>
	/// Pairs a percentage with the generated frame. Only one of BitmapFrame and IconFrame is set;
	/// the bitmap caches read BitmapFrame and the icon cache reads IconFrame.
	/// </summary>
	private struct CacheEntry {
		public Int32 Percent;
		public Bitmap BitmapFrame;
		public Icon IconFrame;

		/// <summary>
		/// Each constructor nulls the unused frame field, so a bitmap entry never reports an icon
		/// and an icon entry never reports a bitmap.
		/// </summary>
		public CacheEntry(Int32 percent, Bitmap bitmap) {
			Percent = percent;
			BitmapFrame = bitmap;

			IconFrame = null;
		}

		public CacheEntry(Int32 percent, Icon icon) {
			Percent = percent;
			IconFrame = icon;

			BitmapFrame = null;
		}
	}

	#endregion
}
