/*
 * Two-state toggle control that draws one of six glyph bitmaps beside its caption, and flips
 * Expanded on click or on release of Space or Enter. Hover, held mouse buttons and held keys are
 * tracked in fields. UpdateCurrentBitmap folds them with the expanded state into the single bitmap
 * OnPaint draws. Bitmaps come from IconRenderer and are rebuilt on scaling and on system color
 * changes. The accumulated scale also sets the caption's vertical offset. Changing Expanded swaps
 * the caption text, refreshes the bitmap and raises ExpandedChanged through the inherited Events
 * list.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

[DefaultEvent("ExpandedChanged")]
internal class DetailsToggle : Control
{
    /// <summary>
    /// Key for the ExpandedChanged handlers in the inherited Events list; static, so every instance
    /// uses the same key.
    /// </summary>
    private static readonly object ExpandedChangedEvent = new object();
    private bool expanded;
    private bool hot;
    /// <summary>
    /// Flags for the left and right buttons currently held; they count as pressed only while the
    /// pointer is over the control.
    /// </summary>
    private MouseButtons pressedButtons;
    private bool spacePressed;
    private bool enterPressed;
    private Bitmap collapsedNormal;
    private Bitmap collapsedHot;
    private Bitmap collapsedPressed;
    private Bitmap expandedNormal;
    private Bitmap expandedHot;
    private Bitmap expandedPressed;
    private Bitmap currentBitmap;
    /// <summary>
    /// Running product of every scale applied so far, starting at 1 by 1; scaling by 1.25 and then
    /// by 1.2 leaves a height factor of 1.5.
    /// </summary>
    private SizeF scaleFactor;
    private IContainer components = null;

    public DetailsToggle()
    {
        InitializeComponent();
        // Selectable lets the control take focus for keyboard use; with StandardDoubleClick off, a
        // quick second click is handled as another click and toggles again.
        SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.Selectable, true);
        SetStyle(ControlStyles.StandardDoubleClick, false);
        scaleFactor = new SizeF(1f, 1f);
        // The control starts collapsed, so the caption starts as the collapsed-state resource
        // text.
        Text = LannoRex.Api.Properties.Resources.czz;
        CreateBitmaps();
        UpdateCurrentBitmap();
    }

    protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
    {
        base.ScaleControl(factor, specified);
        // Multiplied rather than assigned, so repeated scaling compounds.
        scaleFactor.Width *= factor.Width;
        scaleFactor.Height *= factor.Height;
        CreateBitmaps();
        UpdateCurrentBitmap();
    }

    private void CreateBitmaps()
    {
        IconRenderer.RenderButtonBitmaps(out collapsedNormal, out expandedNormal, out collapsedHot, out expandedHot, out collapsedPressed, out expandedPressed, scaleFactor);
    }

    protected override void Dispose(bool disposing)
    {
        // Bitmaps and the container are released only on explicit disposal, and each is
        // null-checked first.
        if (disposing)
        {
            if (collapsedNormal != null)
            {
                collapsedNormal.Dispose();
            }
            if (collapsedHot != null)
            {
                collapsedHot.Dispose();
            }
            if (collapsedPressed != null)
            {
                collapsedPressed.Dispose();
            }
            if (expandedNormal != null)
            {
                expandedNormal.Dispose();
            }
            if (expandedHot != null)
            {
                expandedHot.Dispose();
            }
            if (expandedPressed != null)
            {
                expandedPressed.Dispose();
            }
            if (components != null)
            {
                components.Dispose();
            }
        }
        base.Dispose(disposing);
    }

    [DefaultValue(false)]
    public bool Expanded
    {
        get
        {
            return expanded;
        }
        set
        {
            // Assigning the current value does nothing: no text change, redraw or event.
            if (value != expanded)
            {
                expanded = value;
                if (expanded)
                {
                    Text = LannoRex.Api.Properties.Resources.czy;
                }
                else
                {
                    Text = LannoRex.Api.Properties.Resources.czz;
                }
                // The bitmap is updated before the event is raised, so handlers see the new state
                // fully applied.
                UpdateCurrentBitmap();
                OnExpandedChanged(EventArgs.Empty);
            }
        }
    }

    public event EventHandler ExpandedChanged
    {
        add
        {
            Events.AddHandler(ExpandedChangedEvent, value);
        }
        remove
        {
            Events.RemoveHandler(ExpandedChangedEvent, value);
        }
    }

    protected override void OnGotFocus(EventArgs e)
    {
        base.OnGotFocus(e);
        Invalidate();
    }

    protected override void OnLostFocus(EventArgs e)
    {
        base.OnLostFocus(e);
        Invalidate();
    }

    protected override void OnSystemColorsChanged(EventArgs e)
    {
        base.OnSystemColorsChanged(e);
        CreateBitmaps();
    }

    protected override void OnClick(EventArgs e)
    {
        base.OnClick(e);
        // Mouse clicks and the key-release path in OnKeyUp both end here, so every toggle goes
        // through the Expanded setter.
        Expanded = !Expanded;
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        base.OnPaint(e);
        if (currentBitmap != null)
        {
            e.Graphics.DrawImageUnscaled(currentBitmap, Point.Empty);
            // The caption sits 4 pixels down at normal scale; at a height factor of 1.5,
            // Math.Round(6.0) gives 6.
            int top = (int)Math.Round(4f * scaleFactor.Height);
            // The text area starts 2 pixels right of the glyph and fills the rest of the client
            // width and the height below the offset.
            Rectangle r = new Rectangle(currentBitmap.Width + 2, top, base.ClientSize.Width - currentBitmap.Width - 2, base.ClientSize.Height - top);
            TextRenderer.DrawText(e.Graphics, Text, Font, r, ForeColor, BackColor, TextFormatFlags.SingleLine);
            if (Focused)
            {
                // The focus rectangle fits the measured text, not the whole text area.
                Size textSize = TextRenderer.MeasureText(e.Graphics, Text, Font, r.Size, TextFormatFlags.SingleLine);
                ControlPaint.DrawFocusRectangle(e.Graphics, new Rectangle(r.Location, textSize));
            }
        }
    }

    protected override void OnMouseEnter(EventArgs e)
    {
        base.OnMouseEnter(e);
        hot = true;
        UpdateCurrentBitmap();
    }

    protected override void OnMouseLeave(EventArgs e)
    {
        base.OnMouseLeave(e);
        hot = false;
        UpdateCurrentBitmap();
    }

    protected override void OnMouseMove(MouseEventArgs e)
    {
        base.OnMouseMove(e);
        // While a button is held, the control keeps receiving moves outside its bounds, so hot is
        // recomputed from the position on each move.
        bool inside = new Rectangle(Point.Empty, base.ClientSize).Contains(e.X, e.Y);
        if (inside != hot)
        {
            hot = inside;
            UpdateCurrentBitmap();
        }
    }

    protected override void OnMouseDown(MouseEventArgs e)
    {
        base.OnMouseDown(e);
        // Only the left and right buttons are tracked; other buttons still refresh the bitmap but
        // never count as pressed.
        bool isTrackedButton = e.Button == MouseButtons.Left || MouseButtons.Right == e.Button;
        if (isTrackedButton)
        {
            base.Focus();
            pressedButtons |= e.Button;
        }
        UpdateCurrentBitmap();
    }

    protected override void OnMouseUp(MouseEventArgs e)
    {
        base.OnMouseUp(e);
        bool isTrackedButton = e.Button == MouseButtons.Left || MouseButtons.Right == e.Button;
        if (isTrackedButton)
        {
            // Clears only the released button's bit, so with both buttons held, releasing one
            // still shows the pressed image.
            pressedButtons &= ~e.Button;
        }
        UpdateCurrentBitmap();
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
        base.OnKeyDown(e);
        if (e.KeyCode == Keys.Space)
        {
            spacePressed = true;
        }
        else
        {
            if (e.KeyCode != Keys.Return)
            {
                // Other keys return early without a redraw.
                return;
            }
            enterPressed = true;
        }
        UpdateCurrentBitmap();
    }

    protected override void OnKeyUp(KeyEventArgs e)
    {
        base.OnKeyUp(e);
        if (e.KeyCode == Keys.Space)
        {
            spacePressed = false;
        }
        else
        {
            if (e.KeyCode != Keys.Return)
            {
                return;
            }
            enterPressed = false;
        }
        // The flag is cleared before toggling, so the bitmap the setter picks is an unpressed one.
        OnClick(EventArgs.Empty);
    }

    private void UpdateCurrentBitmap()
    {
        Bitmap bitmap;
        if (expanded)
        {
            if (hot)
            {
                // While hovering, a held mouse button or key selects the pressed image; for
                // example, expanded, hot and left button down gives expandedPressed.
                bool pressed = (0 != (int)pressedButtons || spacePressed) || enterPressed;
                if (pressed)
                {
                    bitmap = expandedPressed;
                }
                else
                {
                    bitmap = expandedHot;
                }
            }
            else
            {
                // Off the control, held mouse buttons are ignored, so dragging away mid-press
                // shows the normal image, while held keys still show pressed.
                bool pressed = spacePressed || enterPressed;
                if (pressed)
                {
                    bitmap = expandedPressed;
                }
                else
                {
                    bitmap = expandedNormal;
                }
            }
        }
        else
        {
            if (hot)
            {
                bool pressed = (0 != (int)pressedButtons || spacePressed) || enterPressed;
                if (pressed)
                {
                    bitmap = collapsedPressed;
                }
                else
                {
                    bitmap = collapsedHot;
                }
            }
            else
            {
                bool pressed = spacePressed || enterPressed;
                if (pressed)
                {
                    bitmap = collapsedPressed;
                }
                else
                {
                    bitmap = collapsedNormal;
                }
            }
        }
        // Repaints only when the chosen bitmap reference changes, not on every mouse move.
        if (currentBitmap != bitmap)
        {
            currentBitmap = bitmap;
            Invalidate();
        }
    }

    protected virtual void OnExpandedChanged(EventArgs e)
    {
        // Handlers are looked up when the event is raised; null means none are attached.
        EventHandler eventHandler = (EventHandler)Events[ExpandedChangedEvent];
        if (null != eventHandler)
        {
            eventHandler(this, e);
        }
    }

    /// <summary>
    /// Sets the control's name from a resource string and its default size to 105 by 22, with
    /// layout suspended while these are set.
    /// </summary>
    private void InitializeComponent()
    {
        SuspendLayout();
        base.Name = ResourceStrings.GetString("", 62014);
        base.Size = new Size(105, 22);
        ResumeLayout(false);
    }
}
