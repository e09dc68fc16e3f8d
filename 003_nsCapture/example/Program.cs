using System;
using System.Drawing;
using System.Drawing.Imaging;

// Usage: CaptureExample.exe first.png second.png
// Writes gray.png and brightness.png from the first image and diff.png, the change mask of the
// second against the first, into the current folder, and prints Difference.
class Program
{
    static void Main(string[] args)
    {
        nsCapture.Graphics graphics = new nsCapture.Graphics();
        // Gray changes under 10 percent are noise; without a low cut every pixel counts as changed.
        graphics.LowCutFilter = 10;

        using (Bitmap first = new Bitmap(args[0]))
        {
            graphics.GrayScale(new Bitmap(first)).Save("gray.png", ImageFormat.Png);
            graphics.Brightness(new Bitmap(first)).Save("brightness.png", ImageFormat.Png);
            graphics.DiffCalc(new Bitmap(first));
        }
        using (Bitmap second = new Bitmap(args[1]))
        {
            graphics.DiffCalc(second).Save("diff.png", ImageFormat.Png);
        }
        Console.WriteLine("Wrote gray.png, brightness.png, diff.png");
        Console.WriteLine("Difference: {0}%", graphics.Difference);
    }
}
