/*
 * A WinForms control that draws a rotating green gradient sweep clipped to a ring. The constructor
 * builds 20 frames at angles 0, 18, … 342 degrees and hands them to a Carousel. Each FrameChanged
 * event invalidates the control, and OnPaint then rotates the drawing by the current frame's
 * angle. Disposing the control also disposes the carousel.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

internal class WaitSpinner : Control, IControlInvoker
{
    private const int FrameCount = 20;
    /// <summary>
    /// Ring thickness as a fraction of size on each side: a 100-pixel control gets a 15-pixel ring.
    /// </summary>
    private const float RingThickness = 0.15F;
    /// <summary>
    /// Gradient width as a fraction of the control's width, with the green peak at its middle.
    /// </summary>
    private const float mid_Gradient = 0.5F;

    /// <summary>
    /// Frames compare equal by angle alone.
    /// </summary>
    private class SpinnerFrame : IEquatable<SpinnerFrame>
    {
        public SpinnerFrame(float angle)
        {
            Angle = angle;
        }

        public float Angle { get; }

        public override int GetHashCode()
        {
            return Angle.GetHashCode();
        }

        public override bool Equals(object? obj)
        {
            if (obj is SpinnerFrame d)
            {

                return Equals(d);

            }
            return false;
        }

        public bool Equals(SpinnerFrame? other)
        {
            return other != null && other.Angle == Angle;
        }
    }

    private Carousel<SpinnerFrame> _frameCarousel;

    public WaitSpinner()
    {
        SpinnerFrame[] frames;

        // Double buffering lets each frame repaint without flicker, and the transparent style
        // allows BackColor to be Transparent.
        SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
        BackColor = Color.Transparent;
        frames = new SpinnerFrame[FrameCount];
        for (int i = 0; i < FrameCount; i++)
        {
            // Angle = 360 * i / 20, e.g. i = 5 gives 90 degrees.
            var v = i / (float)FrameCount;
            frames[i] = new SpinnerFrame((float)(360f * v));
        }

        _frameCarousel = new Carousel<SpinnerFrame>(this);
        _frameCarousel.FrameChanged += FrameCarousel_FrameChanged;
        _frameCarousel.CurrentFrames = new FrameSet<SpinnerFrame>(frames, 50);

    }

    protected override void Dispose(bool disposing)
    {

        if (disposing)
        {
            _frameCarousel.Dispose();
        }
        base.Dispose(disposing);
    }

    private void FrameCarousel_FrameChanged(object? sender, FrameChangedArgs<SpinnerFrame> e)
    {
        Invalidate();
    }

    /// <summary>
    /// These report visibility, whether a window handle exists and whether the control is disposed,
    /// read straight from the Control base.
    /// </summary>
    bool IControlInvoker.Visible => base.Visible;

    bool IControlInvoker.CanInvoke => base.IsHandleCreated;

    bool IControlInvoker.HasBeenDisposed => base.IsDisposed;

    protected override void OnPaint(PaintEventArgs pe)
    {

        float x = 0F;
        float y = 0F;
        float w = Width;
        float h = Height;

        RectangleF r = new RectangleF(x, y, w, h);

        float xx = r.Width / 2;
        float yy = r.Height / 2;


        pe.Graphics.SmoothingMode = SmoothingMode.HighQuality;
        pe.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
        pe.Graphics.InterpolationMode = InterpolationMode.Bilinear;

        using (GraphicsPath gp = new GraphicsPath())
        {
            gp.AddEllipse(r);

            using GraphicsPath gp1 = new GraphicsPath();
            // Both ellipses go into gp, and its default alternate fill mode leaves only the band
            // between them as the clip; the inner ellipse is inset by RingThickness on every side.
            gp.AddEllipse(r.X + (r.Width * RingThickness),
            r.Y + (r.Height * RingThickness),
            r.Width - (r.Width * RingThickness * 2),
            r.Height - (r.Height * RingThickness * 2));
            pe.Graphics.SetClip(gp, CombineMode.Replace);
            pe.Graphics.SetClip(gp1, CombineMode.Exclude);

            // The origin moves to the centre, and the Prepend rotation turns the drawing about
            // that centre.
            pe.Graphics.TranslateTransform(xx, yy);
            if (_frameCarousel.CurrentFrame != null)
            {

                pe.Graphics.RotateTransform(_frameCarousel.CurrentFrame.Angle, MatrixOrder.Prepend);

            }

            // For width 100: hf is 25 and f is 75, so the brush runs transparent at 25, green at
            // 50 and transparent at 75.
            float hf = (r.Width * mid_Gradient) / 2F;
            float f = hf + (r.Width * mid_Gradient);
            using LinearGradientBrush brush = new LinearGradientBrush(new PointF(hf, 0), new PointF(f, 0), Color.Transparent, Color.Transparent);
            ColorBlend blend = new ColorBlend(3);
            blend.Colors[0] = Color.Transparent;
            blend.Colors[1] = Color.Green;
            blend.Colors[2] = Color.Transparent;
            blend.Positions[0] = 0.0f;
            blend.Positions[1] = 1F * mid_Gradient;
            blend.Positions[2] = 1.0f;
            brush.InterpolationColors = blend;

            // In rotated coordinates the rectangle spans x -25..25 and y -50..0, a strip from the
            // centre to the edge. With the brush's default tiling it covers exactly one gradient
            // period, greenest on the centre line, and the clip keeps only its part inside the
            // ring.
            pe.Graphics.FillRectangle(brush, hf - xx, 0 - yy, f - hf, r.Height / 2);

        }

    }
}
