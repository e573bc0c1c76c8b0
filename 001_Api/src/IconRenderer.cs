/*
 * Produces the status controls' details button images and two drawing helpers. RenderButtonBitmaps
 * scales a 19-pixel base size and has RenderButton draw six round buttons, collapsed and expanded
 * in three face colors. BlendColors mixes two colors per channel, and DrawImageWithAlpha draws an
 * image at reduced opacity.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

// Drawing helpers of the status controls.
internal static class IconRenderer
{
    // Mixes overlay into color, amount from 0 (only color) to 255 (only overlay).
    public static Color BlendColors(Color color, Color overlay, int amount)
    {
        // Integer arithmetic truncates toward zero. With color 0, overlay 255 and amount 128, the
        // result is 0 + 255*128/255 = 128. With color 255, overlay 0 and amount 128, it is 255 +
        // (-32640/255) = 255 - 128 = 127.
        int Mix(int a, int b) => a + (b - a) * amount / 255;
        return Color.FromArgb(Mix(color.A, overlay.A), Mix(color.R, overlay.R), Mix(color.G, overlay.G), Mix(color.B, overlay.B));
    }

    public static void DrawImageWithAlpha(Graphics graphics, Image image, Rectangle bounds, byte alpha)
    {
        // The matrix starts as identity, so only alpha is scaled: alpha 128 multiplies each
        // pixel's alpha by about 0.502.
        var matrix = new ColorMatrix { Matrix33 = alpha / 255f };
        using (var attributes = new ImageAttributes()) {
            attributes.SetColorMatrix(matrix);
            graphics.DrawImage(image, bounds, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes);
        }
    }

    // The round details button with a chevron pointing down (collapsed) or up (expanded), in three looks.
    public static void RenderButtonBitmaps(out Bitmap collapsedNormal, out Bitmap expandedNormal, out Bitmap collapsedHot,
        out Bitmap expandedHot, out Bitmap collapsedPressed, out Bitmap expandedPressed, SizeF scaleFactor)
    {
        // A scale of 1.5 gives (int)28.5 = 28 pixels, and the Max keeps each side at least 1 for
        // tiny factors. Each of the six bitmaps is new and is left to the caller to dispose.
        var size = new Size(Math.Max(1, (int)(19 * scaleFactor.Width)), Math.Max(1, (int)(19 * scaleFactor.Height)));
        collapsedNormal = RenderButton(size, false, SystemColors.Control);
        expandedNormal = RenderButton(size, true, SystemColors.Control);
        collapsedHot = RenderButton(size, false, SystemColors.ControlLight);
        expandedHot = RenderButton(size, true, SystemColors.ControlLight);
        collapsedPressed = RenderButton(size, false, SystemColors.ControlDark);
        expandedPressed = RenderButton(size, true, SystemColors.ControlDark);
    }

    private static Bitmap RenderButton(Size size, bool expanded, Color face)
    {
        var bitmap = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
        using (var g = Graphics.FromImage(bitmap))
        using (var brush = new SolidBrush(face))
        using (var pen = new Pen(SystemColors.ControlText, Math.Max(1f, size.Width / 10f))) {
            g.SmoothingMode = SmoothingMode.AntiAlias;
            // The ellipse spans size minus 1, so its outline stays inside the bitmap.
            g.FillEllipse(brush, 0, 0, size.Width - 1, size.Height - 1);
            g.DrawEllipse(Pens.Gray, 0, 0, size.Width - 1, size.Height - 1);
            // dy is positive when collapsed, which puts the chevron's middle point below its two
            // ends so it points down. Expanded flips the sign.
            float w = size.Width, h = size.Height, dy = expanded ? -h / 8 : h / 8;
            g.DrawLines(pen, new[] { new PointF(w * 0.3f, h / 2 - dy), new PointF(w / 2, h / 2 + dy), new PointF(w * 0.7f, h / 2 - dy) });
        }
        return bitmap;
    }
}
