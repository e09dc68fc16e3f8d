/*
 * Checks the Graphics conversions on tiny one-row bitmaps built by Row and Gray. Pixels are
 * compared through ToArgb, so alpha counts too. The diff test relies on the order of its own
 * DiffCalc calls, since each call compares against the frame before it.
 */
using System.Drawing;
using Xunit;
using stARGB = nsCapture.Graphics.stARGB;

// One class, so that the tests run one at a time: Graphics keeps its previous frame in static fields.
public class GraphicsTests
{
    // A bitmap one pixel high with the given colors from left to right.
    static Bitmap Row(params Color[] colors)
    {
        Bitmap bmp = new Bitmap(colors.Length, 1);
        for (int x = 0; x < colors.Length; x++) { bmp.SetPixel(x, 0, colors[x]); }
        return bmp;
    }

    static Color Gray(int level)
    {
        return Color.FromArgb(level, level, level);
    }

    [Fact]
    public void GrayScaleWeighsRedGreenAndBlue()
    {
        nsCapture.Graphics graphics = new nsCapture.Graphics();
        Bitmap bmp = Row(Color.White, Color.Red);

        byte[,] gray = graphics.BitmapToByte(bmp);
        // Arrays are indexed [row, column], so the one-pixel-high bitmap gives a single inner row.
        // White comes out as 254, not 255, and pure red as 76.
        Assert.Equal(new byte[,] { { 254, 76 } }, gray);
        // Gray from the ARGB array must match BitmapToByte exactly.
        Assert.Equal(gray, nsCapture.Graphics.GrayScaleB(graphics.BitmapToARGB(bmp), bmp.Size));

        // GrayScale changes bmp itself, so its pixels are read back without using the return
        // value.
        graphics.GrayScale(bmp);
        Assert.Equal(Gray(254).ToArgb(), bmp.GetPixel(0, 0).ToArgb());
        Assert.Equal(Gray(76).ToArgb(), bmp.GetPixel(1, 0).ToArgb());
    }

    [Fact]
    public void BrightnessStretchesTheUsedRangeOnto0To255()
    {
        nsCapture.Graphics graphics = new nsCapture.Graphics();
        Bitmap bmp = Row(Gray(50), Gray(110), Gray(200));

        graphics.Brightness(bmp);
        Assert.Equal(Gray(0).ToArgb(), bmp.GetPixel(0, 0).ToArgb());
        // The middle level maps to (110 - 50) * 255 / (200 - 50) = 102, while the lowest level
        // goes to 0 and the highest to 255.
        Assert.Equal(Gray(102).ToArgb(), bmp.GetPixel(1, 0).ToArgb());
        Assert.Equal(Gray(255).ToArgb(), bmp.GetPixel(2, 0).ToArgb());

        byte[,] stretched = graphics.BrightnessB(new byte[,] { { 50, 110, 200 } }, new Size(3, 1));
        Assert.Equal(new byte[,] { { 0, 102, 255 } }, stretched);

        // A single level has no range to stretch and is left as it is.
        Bitmap flat = graphics.Brightness(Row(Gray(90), Gray(90)));
        Assert.Equal(Gray(90).ToArgb(), flat.GetPixel(1, 0).ToArgb());
        Assert.Equal(new byte[,] { { 90, 90 } }, graphics.BrightnessB(new byte[,] { { 90, 90 } }, new Size(2, 1)));
    }

    [Fact]
    public void DiffCalcMarksPixelsThatChangedSinceThePreviousFrame()
    {
        nsCapture.Graphics graphics = new nsCapture.Graphics();
        graphics.LowCutFilter = 10; // a gray change of 25 or more counts

        // The first frame has nothing to compare against, so the picture comes back unchanged and
        // Difference is 0.
        Bitmap first = graphics.DiffCalc(Row(Color.Red, Gray(0), Gray(0), Gray(0)));
        Assert.Equal(Color.Red.ToArgb(), first.GetPixel(0, 0).ToArgb());
        Assert.Equal(0, graphics.Difference);

        // Pure green 41 and 43 weigh in as gray 24 and 25.
        Bitmap mask = graphics.DiffCalc(Row(Color.Red, Color.FromArgb(0, 41, 0), Color.FromArgb(0, 43, 0), Color.White));
        // Pixel 0 is unchanged and gray 24 stays under the cut, while gray 25 and white reach it.
        // That marks 2 of 4 pixels, which gives 50 percent.
        Assert.Equal(new byte[] { 0, 0, 255, 255 },
                     new[] { mask.GetPixel(0, 0).R, mask.GetPixel(1, 0).R, mask.GetPixel(2, 0).R, mask.GetPixel(3, 0).R });
        Assert.Equal(50, graphics.Difference);

        // An identical frame shows no change. This holds only because the stored frame is the last
        // input and not the mask.
        graphics.DiffCalc(Row(Color.Red, Color.FromArgb(0, 41, 0), Color.FromArgb(0, 43, 0), Color.White));
        Assert.Equal(0, graphics.Difference);
    }

    [Fact]
    public void ConvertsBetweenBitmapsAndArrays()
    {
        nsCapture.Graphics graphics = new nsCapture.Graphics();
        Size size = new Size(2, 1);
        stARGB[,] argb = graphics.BitmapToARGB(Row(Color.FromArgb(255, 10, 20, 30), Color.FromArgb(128, 40, 50, 60)));
        Assert.Equal(new byte[] { 30, 20, 10, 255 }, new[] { argb[0, 0].B, argb[0, 0].G, argb[0, 0].R, argb[0, 0].A });

        // ARGBToBitmap fills the bitmap it is given and keeps the half-transparent alpha of 128.
        Bitmap copy = graphics.ARGBToBitmap(argb, new Bitmap(2, 1));
        Assert.Equal(Color.FromArgb(128, 40, 50, 60).ToArgb(), copy.GetPixel(1, 0).ToArgb());

        Bitmap gray = graphics.ByteToBitmap(new byte[,] { { 0, 128 } }, new Bitmap(2, 1));
        Assert.Equal(Gray(128).ToArgb(), gray.GetPixel(1, 0).ToArgb());

        Assert.Equal(graphics.BitmapToARGB(gray), graphics.ByteToARGB(new byte[,] { { 0, 128 } }, size));
        // BitToARGB maps 0 to black and 1 to white. ByteToWR on the next line maps 0 to white and
        // 255 to red.
        Assert.Equal(graphics.BitmapToARGB(Row(Color.Black, Color.White)), graphics.BitToARGB(new byte[,] { { 0, 1 } }, size));
        Assert.Equal(graphics.BitmapToARGB(Row(Color.White, Color.Red)), graphics.ByteToWR(new byte[,] { { 0, 255 } }, size));
    }
}
