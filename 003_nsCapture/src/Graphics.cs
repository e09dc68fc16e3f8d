/*
 * Converts GDI+ bitmaps, 32-bit pixel arrays and gray byte arrays into one another, and provides
 * gray conversion, contrast stretching and frame-to-frame change detection. Each Bitmap method
 * locks the whole bitmap as 32bpp ARGB and copies its pixels into a [height, width] array of
 * stARGB. It then works on that array and, when it changes the image in place, copies the array
 * back before UnlockBits. Gray levels come from the precomputed GrayK table. All state is static,
 * so every instance shares the tables, the DiffCalc baseline, the threshold and the last result.
 * Difference reflects a comparison only after two same-size frames have gone through DiffCalc.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace nsCapture
{
    public partial class Graphics
    {
        #region Structure
        /// <summary>
        /// Field order B, G, R, A matches the byte order of one Format32bppArgb pixel in memory, so
        /// a [height, width] array of these four-byte values lines up with the locked pixel rows
        /// and can be copied as a block.
        /// </summary>
        public struct stARGB
        {
            public byte B, G, R, A;
        }
        #endregion

        #region member
        /// <summary>
        /// Weights for red, green and blue in the gray conversion; they sum to about 1, so a pixel
        /// with equal channels keeps roughly its level.
        /// </summary>
        private static readonly float BRK = 0.298912f;
        private static readonly float BGK = 0.586611f;
        private static readonly float BBK = 0.114478f;
        /// <summary>
        /// GrayK[v] holds v times each weight, truncated to a byte, so a gray value is three
        /// lookups and a sum; for white, 76 + 149 + 29 = 254.
        /// </summary>
        private static stARGB[] GrayK = new stARGB[256];
        /// <summary>
        /// Level mapping refilled by every BrightnessB call before use; shared by all instances.
        /// </summary>
        private static double[] BriK = new double[256];
        /// <summary>
        /// Gray baseline frame of the last DiffCalc call, [height, width]; null until the first
        /// call and again after any instance is constructed.
        /// </summary>
        private static byte[,] mGRY;
        /// <summary>
        /// Percentage of pixels marked changed in the last comparison; stays 0 until DiffCalc has
        /// compared two frames.
        /// </summary>
        private static double mSUM;
        private static double mDifference;
        private static int mDetectLevel;
        /// <summary>
        /// Change threshold on the 0..255 gray scale; 0 until LowCutFilter is set.
        /// </summary>
        private static int mLCF;
        #endregion

        #region private 
        /// <summary>
        /// RtlMoveMemory takes the destination first and a length in bytes.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "RtlMoveMemory")]
        private static extern unsafe void MoveMemory(void* pDestination, void* pSource, int Length);
        #endregion

        #region constructor/destructor
        /// <summary>
        /// All fields are static, so constructing any instance rebuilds the shared tables and drops
        /// the DiffCalc baseline for every instance.
        /// </summary>
        public Graphics()
        {
            InitGrayK();
            mGRY = null;
            mDetectLevel = 50;
        }
        ~Graphics()
        {
        }
        #endregion

        #region InitGrayK
        static void InitGrayK()
        {
            int xi; double xd;
            for (xi = 0; xi < 256; xi++)
            {
                // Each product is clamped before the byte cast; with weights below 1 the largest,
                // 255 * 0.586611 = 149.6, truncates to 149.
                xd = xi * BRK; if (xd > 255.0) { xd = 255.0; }
                GrayK[xi].R = (byte)xd;
                xd = xi * BGK; if (xd > 255.0) { xd = 255.0; }
                GrayK[xi].G = (byte)xd;
                xd = xi * BBK; if (xd > 255.0) { xd = 255.0; }
                GrayK[xi].B = (byte)xd;
            }
        }
        #endregion

        #region properties
        public double Difference
        {
            get
            {
                // Copies the last comparison result on each read.
                mDifference = mSUM;
                return mDifference;
            }
        }
        public int DetectLevel
        {
            get { return mDetectLevel; }
            set { mDetectLevel = value; }
        }
        public int LowCutFilter
        {
            // Stored on 0..255 and shown as a percent, truncating both ways: 20 stores 51 and
            // reads back as 20, but 10 stores 25 (from 25.5) and reads back as 9.
            get { return mLCF * 100 / 255; }
            set { mLCF = (int)(255 * value * 0.01); }
        }
        #endregion

        #region Byte to Bitmap function
        /// <summary>
        /// Locking as Format32bppArgb gives 32-bit pixels whatever the bitmap's own format, and
        /// UnlockBits writes the copied array back; the array must be at least Height by Width.
        /// </summary>
        public Bitmap ARGBToBitmap(stARGB[,] RGB, Bitmap BMP)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;

            xrc = new Rectangle(0, 0, BMP.Width, BMP.Height);
            xBMPD = BMP.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            UnsafeCopy(RGB, xIP);
            BMP.UnlockBits(xBMPD);
            return (BMP);
        }
        /// <summary>
        /// Each gray byte becomes an opaque pixel with equal R, G and B, and these pixels overwrite
        /// the locked bitmap.
        /// </summary>
        public Bitmap ByteToBitmap(byte[,] SRC, Bitmap BMP)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;
            stARGB[,] x8a;

            xrc = new Rectangle(0, 0, BMP.Width, BMP.Height);
            xBMPD = BMP.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            x8a = ByteToARGB(SRC, BMP.Size);
            UnsafeCopy(x8a, xIP);
            BMP.UnlockBits(xBMPD);
            return (BMP);
        }
        public stARGB[,] ByteToARGB(byte[,] SRC, Size siz)
        {
            stARGB[,] x8a;
            int xh, xw;

            x8a = new stARGB[siz.Height, siz.Width];
            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    x8a[xh, xw].A = 255;
                    x8a[xh, xw].R = x8a[xh, xw].G = x8a[xh, xw].B = SRC[xh, xw];
                }
            }
            return (x8a);
        }
        /// <summary>
        /// Turns a 0/1 mask into black and white: 1 times 255 gives 255 and 0 stays 0. DiffCalc's
        /// mask holds only these two values.
        /// </summary>
        public stARGB[,] BitToARGB(byte[,] SRC, Size siz)
        {
            stARGB[,] x8a;
            int xh, xw;

            x8a = new stARGB[siz.Height, siz.Width];
            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    x8a[xh, xw].A = 255;
                    x8a[xh, xw].R = x8a[xh, xw].G = x8a[xh, xw].B = (byte)(SRC[xh, xw] * 255);
                }
            }
            return (x8a);
        }
        /// <summary>
        /// Red and alpha stay 255 while green and blue fall as the value rises, so 0 gives white,
        /// 255 gives pure red and 128 gives (255, 127, 127).
        /// </summary>
        public stARGB[,] ByteToWR(byte[,] SRC, Size siz)
        {
            stARGB[,] x8a;
            int xh, xw;

            x8a = new stARGB[siz.Height, siz.Width];
            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    x8a[xh, xw].A = x8a[xh, xw].R = 255;
                    x8a[xh, xw].G = x8a[xh, xw].B = (byte)(255 - SRC[xh, xw]);
                }
            }
            return (x8a);
        }

        #endregion
        #region Bitmap to byte / Bitmap to ARGB function
        /// <summary>
        /// Reads the pixels into a new [height, width] array; the bitmap's pixels are left as they
        /// were.
        /// </summary>
        public stARGB[,] BitmapToARGB(Bitmap bmp)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;
            stARGB[,] x8a;

            xrc = new Rectangle(0, 0, bmp.Width, bmp.Height);
            xBMPD = bmp.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            x8a = new stARGB[bmp.Height, bmp.Width];
            UnsafeCopy(xIP, ref x8a);
            bmp.UnlockBits(xBMPD);
            return (x8a);
        }
        public byte[,] BitmapToByte(Bitmap bmp)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;
            stARGB[,] x8a;
            byte[,] xb;

            xrc = new Rectangle(0, 0, bmp.Width, bmp.Height);
            xBMPD = bmp.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            x8a = new stARGB[bmp.Height, bmp.Width];
            UnsafeCopy(xIP, ref x8a);
            bmp.UnlockBits(xBMPD);
            // The gray conversion runs after UnlockBits, on the copied array.
            xb = GrayScaleB(x8a, bmp.Size);
            return (xb);
        }
        #endregion

        #region GrayScale
        /// <summary>
        /// Converts the bitmap to gray in place and returns the same object, not a copy.
        /// </summary>
        public Bitmap GrayScale(Bitmap BMP)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;
            stARGB[,] x8a;

            xrc = new Rectangle(0, 0, BMP.Width, BMP.Height);
            xBMPD = BMP.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            x8a = new stARGB[xBMPD.Height, xBMPD.Width];
            UnsafeCopy(xIP, ref x8a);
            x8a = GrayScale(x8a, BMP.Size);
            UnsafeCopy(x8a, xIP);
            BMP.UnlockBits(xBMPD);
            return (BMP);
        }

        // Byte to gray scale
        public static byte[,] GrayScaleB(stARGB[,] SRC, Size siz)
        {
            byte[,] x8a;
            int xh, xw, xi;

            x8a = new byte[siz.Height, siz.Width];
            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    // Each channel takes its weighted share from GrayK: (200, 100, 50) gives 59 +
                    // 58 + 5 = 122. Alpha is ignored.
                    xi = GrayK[SRC[xh, xw].R].R + GrayK[SRC[xh, xw].G].G + GrayK[SRC[xh, xw].B].B;
                    if (xi > 255) { xi = 255; }
                    x8a[xh, xw] = (byte)xi;
                }
            }

            return (x8a);
        }
        /// <summary>
        /// Grays the array in place with the same table sum as GrayScaleB and forces alpha to 255,
        /// so any transparency is lost; the returned array is SRC itself.
        /// </summary>
        private static stARGB[,] GrayScale(stARGB[,] SRC, Size siz)
        {
            int xh, xw;

            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    SRC[xh, xw].A = 255;
                    SRC[xh, xw].R = SRC[xh, xw].G = SRC[xh, xw].B =
                       (byte)(GrayK[SRC[xh, xw].R].R + GrayK[SRC[xh, xw].G].G + GrayK[SRC[xh, xw].B].B);
                }
            }

            return (SRC);
        }
        #endregion

        #region Brightness
        /// <summary>
        /// Stretches contrast in place and returns the same bitmap; alpha stays as read.
        /// </summary>
        public Bitmap Brightness(Bitmap BMP)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;
            stARGB[,] x8a;

            xrc = new Rectangle(0, 0, BMP.Width, BMP.Height);
            xBMPD = BMP.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            x8a = new stARGB[xBMPD.Height, xBMPD.Width];
            UnsafeCopy(xIP, ref x8a);
            x8a = Brightness(x8a, BMP.Size);
            UnsafeCopy(x8a, xIP);
            BMP.UnlockBits(xBMPD);
            return (BMP);
        }
        /// <summary>
        /// Finds the lowest and highest level used by any channel of any pixel, then maps that one
        /// shared span linearly onto 0..255 for all three channels.
        /// </summary>
        private static stARGB[,] Brightness(stARGB[,] SRC, Size siz)
        {
            int xh, xw, xi;
            byte xmi = 0xff;
            byte xmx = 0x00;
            byte[] xb = new byte[256];

            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    // カラー使用回数取得
                    xb[SRC[xh, xw].R] = xb[SRC[xh, xw].G] = xb[SRC[xh, xw].B] = 1;
                }
            }
            // 先頭が歯抜け？
            for (xi = 0; xi < 256; xi++)
            {
                // With no pixels nothing is marked, xmi stays 255 and xmx 0, and the factor falls
                // back to 1.
                if (xb[xi] == 1)
                {
                    xmi = (byte)xi;
                    break;
                }
            }
            // 突端が歯抜け？
            for (xi = 255; xi >= 0; xi--)
            {
                if (xb[xi] == 1)
                {
                    xmx = (byte)xi;
                    break;
                }
            }
            // Stretches the used range [xmi, xmx] onto 0..255. For 50..200, fp = 1.7, and 200 maps
            // to 150 * 1.7 = 255. A single level has no range, keeps factor 1 and is left unchanged.
            float fp = (xmx > xmi) ? 255f / (xmx - xmi) : 1;
            float fp2 = fp * (xmx - xmi);
            // Scales fp back if float rounding pushes the top of the span above 255, keeping the
            // brightest level inside the byte range.
            if (fp2 > 255)
            {
                fp = fp / (fp2 / 255);
            }
            // Skips the pass when the factor is 1: the range is already 0..255, or a single level.
            if ((int)(fp * 10000) != 10000)
            {
                for (xh = 0; xh < siz.Height; xh++)
                {
                    for (xw = 0; xw < siz.Width; xw++)
                    {
                        // The subtraction never goes negative because xmi is the minimum over
                        // every channel; level xmx lands at 255.
                        SRC[xh, xw].R = (byte)(((float)SRC[xh, xw].R - xmi) * fp);
                        SRC[xh, xw].G = (byte)(((float)SRC[xh, xw].G - xmi) * fp);
                        SRC[xh, xw].B = (byte)(((float)SRC[xh, xw].B - xmi) * fp);
                    }
                }
            }
            return (SRC);
        }

        /// <summary>
        /// Same stretch for a gray byte array, done through the BriK table, and it returns a new
        /// array instead of changing SRC. For levels 50..200, fp is 1.7 and level 100 becomes 50 *
        /// 1.7 = 85.
        /// </summary>
        public byte[,] BrightnessB(byte[,] SRC, Size siz)
        {
            int xh, xw, xi;
            byte xmi = 0xff;
            byte xmx = 0x00;
            byte[,] x8a;
            byte[] xb = new byte[256];

            for (xh = 0; xh < siz.Height; xh++)
            {
                for (xw = 0; xw < siz.Width; xw++)
                {
                    // カラー使用回数取得
                    xb[SRC[xh, xw]] = 1;
                }
            }
            // 先頭が歯抜け？
            for (xi = 0; xi < 256; xi++)
            {
                if (xb[xi] == 1)
                {
                    xmi = (byte)xi;
                    break;
                }
            }
            // 突端が歯抜け？
            for (xi = 255; xi >= 0; xi--)
            {
                if (xb[xi] == 1)
                {
                    xmx = (byte)xi;
                    break;
                }
            }
            // A single level keeps factor 1, so the copy below returns it unchanged.
            float fp = (xmx > xmi) ? 255f / (xmx - xmi) : 1;
            float fp2 = fp * (xmx - xmi);
            if (fp2 > 255)
            {
                fp = fp / (fp2 / 255);
            }
            // Levels below xmi do not occur in SRC; setting them to 0 leaves no stale table
            // entries.
            for (xi = 0; xi < xmi; xi++) { BriK[xi] = 0; }
            for (xi = xmi; xi < 256; xi++) { BriK[xi] = (xi - xmi) * fp; }
            x8a = new byte[siz.Height, siz.Width];
            if ((int)(fp * 10000) != 10000)
            {
                for (xh = 0; xh < siz.Height; xh++)
                {
                    for (xw = 0; xw < siz.Width; xw++)
                    {
                        x8a[xh, xw] = (byte)BriK[SRC[xh, xw]];
                    }
                }
            }
            else
            {
                // Cloning keeps the result a separate array from SRC in this branch too.
                x8a = (byte[,])SRC.Clone();
            }
            return (x8a);
        }
        #endregion

        #region DiffCalc
        /// <summary>
        /// Converts the frame to gray and marks each pixel whose level moved at least the threshold
        /// since the baseline. It stores the share of marked pixels for Difference and overwrites
        /// the bitmap with the mask in black and white.
        /// </summary>
        public Bitmap DiffCalc(Bitmap BMP)
        {
            Rectangle xrc;
            BitmapData xBMPD;
            IntPtr xIP;
            stARGB[,] x8a;

            xrc = new Rectangle(0, 0, BMP.Width, BMP.Height);
            xBMPD = BMP.LockBits(xrc, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            xIP = xBMPD.Scan0;
            x8a = new stARGB[xBMPD.Height, xBMPD.Width];
            UnsafeCopy(xIP, ref x8a);
            // 差分比較
            byte[,] xg = GrayScaleB(x8a, BMP.Size);
            byte[,] xb = new byte[BMP.Height, BMP.Width];
            // The first frame, or one of another size than the baseline, only becomes the baseline
            // and is returned unchanged.
            if (mGRY == null || mGRY.GetLength(0) != BMP.Height || mGRY.GetLength(1) != BMP.Width)
            {
                mGRY = xg;
                // UnlockBits is needed on this early path too, or the bitmap stays locked.
                BMP.UnlockBits(xBMPD);
                return (BMP);
            }
            // 比較絵作成
            byte xdiff;
            ulong xcount = 0;
            for (int xh = 0; xh < BMP.Height; xh++)
            {
                for (int xw = 0; xw < BMP.Width; xw++)
                {
                    xdiff = (byte)Math.Abs(mGRY[xh, xw] - xg[xh, xw]);
                    xb[xh, xw] = 1;
                    // A pixel counts as changed once the difference reaches mLCF; with the
                    // threshold at 0 no difference is below it, so every pixel is marked.
                    if (xdiff < mLCF)
                    {
                        xb[xh, xw] = 0;
                    }
                    xcount += xb[xh, xw];
                }
            }
            // The current gray frame goes into the baseline array, so the next call compares
            // against this frame.
            UnsafeCopy(xg, mGRY);
            // Share of marked pixels in percent: 30720 marked in a 640 x 480 frame of 307200
            // pixels gives 10.
            mSUM = (float)xcount * 100 / (BMP.Width * BMP.Height);
            x8a = BitToARGB(xb, BMP.Size);
            // The mask replaces the captured pixels, so the caller gets back the mask, not the
            // frame.
            UnsafeCopy(x8a, xIP);

            BMP.UnlockBits(xBMPD);
            return (BMP);
        }
        #endregion

        #region IntPtr Unsafe Copy
        /// <summary>
        /// Copies siz raw bytes from SRC to DST; a zero or negative size returns before either
        /// pointer is used.
        /// </summary>
        static unsafe void UnsafeCopy(IntPtr SRC, IntPtr DST, int siz)
        {
            void* sp;
            void* dp;

            if (siz <= 0)
            {
                return;
            }
            sp = SRC.ToPointer();
            dp = DST.ToPointer();
            MoveMemory(dp, sp, siz);
        }

        #endregion
    }
}
