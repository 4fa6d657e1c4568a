/*
 * Automatic tone and colour correction for System.Drawing bitmaps. BitmapFilters wraps it: each
 * call copies the source pixels into a BitmapEx, relays that copy's Progress and Done events, runs
 * one correction and writes the result into a new 24bpp bitmap. BitmapEx keeps pixels in a flat
 * row-major ColorEx array, counts them into Histogram objects over RGB, combined grey or HSL
 * channels, turns those counts into clip-and-stretch lookup tables with ClipHistogram, and remaps
 * every pixel in place. ColorEx supplies the per-pixel conversions between RGB, HSL, CIE XYZ and
 * Lab. Progress is measured against an operation count estimated before work starts, and a depth
 * counter lets one operation run inside another as a single reported task.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
namespace ImageLib
{
    
    /// <summary>
    /// Holds no image state, only its two events. Every method builds a fresh BitmapEx from the
    /// source, so the source bitmap is only read, and each call returns a new 24bpp Bitmap of the
    /// same size.
    /// </summary>
    public class BitmapFilters
    {
        /// <summary>
        /// Autoadjusts the contrast of the picture, unclipping and expanding the dynamic range (at the cost of losing some information at the edges) for each color channel separately.
        /// </summary>
        /// <param name="original">The source image.</param>
        /// <returns></returns>
        public Bitmap AutoLevels(Bitmap original)
        {
            // The constructor reads the pixels once, as 24bpp. All later work happens on the
            // copy's array, and ToBitmap writes that array into a new bitmap rather than back into
            // original.
            BitmapEx workingCopy = new BitmapEx(original);
            // Handlers are attached before the operation runs because it raises Progress and Done
            // synchronously while working. Each call wires a new instance, so subscriptions never
            // pile up.
            AddEventHandlers(workingCopy);

            workingCopy.AutoLevels();

            return workingCopy.ToBitmap();
        }
        /// <summary>
        /// Autoadjusts the color balance of photographs, based on hue, saturation and lightness. Vivid colors are preserved, and grays are deemphasized.
        /// </summary>
        /// <param name="original">The source image.</param>
        /// <returns></returns>
        public Bitmap AutoColors(Bitmap original)
        {
            BitmapEx workingCopy = new BitmapEx(original);
            AddEventHandlers(workingCopy);

            workingCopy.AutoColors();

            return workingCopy.ToBitmap();
        }

        /// <summary>
        /// All three channels are stretched through one shared table built from the combined
        /// histogram, with 0.5% clipped at each end. Channels keep their relative order, unlike
        /// AutoLevels, which stretches each channel on its own.
        /// </summary>
        public Bitmap AutoContrast(Bitmap original)
        {
            BitmapEx workingCopy = new BitmapEx(original);
            AddEventHandlers(workingCopy);

            workingCopy.AutoContrast();

            return workingCopy.ToBitmap();
        }

        /// <summary>
        /// Shifts the average Lab a/b tint toward neutral, then runs AutoContrast at 0.3%. Both
        /// stages are reported as one operation with one Done.
        /// </summary>
        public Bitmap AutoWhiteBalance(Bitmap original)
        {
            BitmapEx workingCopy = new BitmapEx(original);
            AddEventHandlers(workingCopy);

            workingCopy.AutoWhiteBalance();

            return workingCopy.ToBitmap();
        }

        private void AddEventHandlers(BitmapEx workingCopy)
        {
            workingCopy.Progress += new BitmapEx.delOnProgress(workingCopy_Progress);
            workingCopy.Done += new BitmapEx.delOnDone(workingCopy_Done);
        }

        /// <summary>
        /// Relays the copy's events under this object's own events, so callers subscribe once to
        /// BitmapFilters instead of to each BitmapEx. Nothing is raised when there are no
        /// subscribers.
        /// </summary>
        void workingCopy_Done(string OperationName)
        {
            if (Done != null)
                Done(OperationName);
        }

        void workingCopy_Progress(string OperationName, float percentDone)
        {
            if (Progress != null)
                Progress(OperationName, percentDone);
        }

        public event BitmapEx.delOnProgress Progress;
        public event BitmapEx.delOnDone Done;
    }

    /// <summary>
    /// Holds an image as a ColorEx array indexed y * Width + x and applies the corrections in
    /// place. Run an operation, then call ToBitmap to get the pixels back out.
    /// </summary>
    public class BitmapEx
    {
        public delegate void delOnProgress(string OperationName, float percentDone);
        public delegate void delOnDone(string OperationName);
        public event delOnProgress Progress;
        public event delOnDone Done;

        private string OpName = "";
        /// <summary>
        /// The member name, produced by ToString, becomes OpName, the string passed to Progress and
        /// Done.
        /// </summary>
        private enum OperationTypeEnum{AutoLevels=100,AutoContrast=101, AutoColors=102,AutoWhiteBalance=103};
        private ColorEx[] data;
        private Bitmap originalBitmap;
        /// <summary>
        /// OpsDone must grow by more than this between two Progress events in the per-pixel loops.
        /// A large image therefore raises about one event per 10000 estimated operations instead of
        /// one per pixel.
        /// </summary>
        const int kProgressStep = 10000;
        const int kOpsToHSL = 15; //estimation of how many CPU operations ToHSL() could take.
        const int kOpsFromHSL = 15;
        /// <summary>
        /// These are relative cost weights. Only their ratio to the other costs matters, because
        /// progress is OpsDone divided by OpsTotal.
        /// </summary>
        const int kOpsToLab = 100;
        const int kOpsFromLab = 100;

        /// <summary>
        /// Nesting depth of running operations, where 0 means idle. ProgressBegin and ProgressEnd
        /// have to be paired, or Done is never raised.
        /// </summary>
        int Progressing = 0;
        /// <summary>
        /// OpsTotal is set by the outermost operation and OpsDone accumulates across nested ones.
        /// LastProgress is the OpsDone value at the last report and is used for throttling.
        /// </summary>
        long OpsTotal = 0;
        long OpsDone = 0;
        long LastProgress = 0;

        /// <summary>
        /// Each estOps method returns what the matching step adds to OpsDone, in units of one per
        /// pixel, so OpsDone reaches OpsTotal when an operation finishes. For AutoColors with N
        /// pixels, this is (15 + 1)N from the HSL histogram plus 30N from the remap loop, 46N in
        /// all.
        /// </summary>
        private long estOpsBuildRGBHistograms()
        {
            return data.Length;
        }

        private long estOpsBuildMonochromaticHistogram()
        {
            return estOpsBuildRGBHistograms();
        }
        private long estOpsBuildHSLHistograms()
        {
            return (kOpsToHSL + 1) * data.Length;
        }

        private long estOpsAutoLevels()
        {
            return estOpsBuildRGBHistograms() + 1 * data.Length;
        }
        private long estOpsAutoContrast()
        {
            return estOpsBuildMonochromaticHistogram() + 1 * data.Length;
        }

        private long estOpsAutoColors()
        {
            return estOpsBuildHSLHistograms() + (kOpsToHSL + kOpsFromHSL) * data.Length;
        }

        private long estOpsAutoWhiteBalance()
        {
            // With N pixels: 100N for the averaging pass, 200N for the correcting pass, and 2N for
            // the nested AutoContrast, 302N in all.
            return (2 * kOpsToLab + kOpsFromLab) * data.Length + estOpsAutoContrast();
        }

        private void RegisterProgress()
        {
            // Storing OpsDone here restarts the kProgressStep throttle window. The percentage is
            // capped at 100.
            LastProgress = OpsDone;
            if (Progress != null)
                Progress(OpName, Math.Min(100f, (float)OpsDone / OpsTotal * 100f));
        }

        /// <summary>
        /// Calls can be nested: AutoWhiteBalance runs AutoContrast inside itself. Only the
        /// outermost call names the operation, resets the counters and sets OpsTotal, so the inner
        /// operation keeps the outer name and adds to the outer estimate instead of restarting it.
        /// </summary>
        private void ProgressBegin(OperationTypeEnum operationType)
        {
            if (Progressing == 0)
            {
                OpName = operationType.ToString();
                LastProgress = 0;
                OpsDone = 0;

                switch (operationType)
                {
                    case OperationTypeEnum.AutoLevels:
                        OpsTotal = estOpsAutoLevels();
                        break;
                    case OperationTypeEnum.AutoContrast:
                        OpsTotal = estOpsAutoContrast();
                        break;
                    case OperationTypeEnum.AutoColors:
                        OpsTotal = estOpsAutoColors();
                        break;
                    case OperationTypeEnum.AutoWhiteBalance:
                        OpsTotal = estOpsAutoWhiteBalance();
                        break;
                }
            }

            Progressing++;
        }

        private void ProgressEnd()
        {
            // Done is raised only when the outermost operation ends. An inner end reports
            // intermediate progress instead, so AutoWhiteBalance raises a single Done.
            Progressing--;

            if (Progressing == 0)
            {
                if (Done != null)
                    Done(OpName);
            }
            else
                RegisterProgress();
        }

        /// <summary>
        /// Builds a lookup table that cuts a percentage of pixels off each end of the histogram and
        /// stretches the remaining range across every bin. The result has one entry per bin, and
        /// all values lie between 0 and the last bin index.
        /// </summary>
        private int[] ClipHistogram(Histogram h, double percentage)
        {
            int[] outputLut = new int[h.ColorOccurrence.Length];

            //Find the minimum and maximum values to cut off (the first minLevels-th
            //and last maxLevels-th values):
            int count = h.ColorOccurrence[0];
            int i = 0;
            // Walks up from the lowest bin until the running count reaches the threshold. At 0.1%
            // of 1,000,000 pixels the threshold is 1000, so minLevel is the first bin with at
            // least 1000 pixels at or below it. With zero pixels the threshold is 0 and minLevel
            // stays 0.
            while (count < (percentage * h.pixelsCount) / 100d)
            {
                i++;
                count += h.ColorOccurrence[i];
            }
            int minLevel = i;

            count = h.ColorOccurrence[h.ColorOccurrence.Length - 1];
            i = h.ColorOccurrence.Length - 1;
            // Mirrors the walk above from the highest bin downward, so maxLevel is the lowest bin
            // with enough pixels at or above it.
            while (count < (percentage * h.pixelsCount) / 100d)
            {
                i--;
                count += h.ColorOccurrence[i];
                outputLut[i] = h.ColorOccurrence.Length - 1;
            }
            int maxLevel = i;

            //Build lut of values to remap, stretching from lut[minLevel]=0 to lut[maxLevel]=h.ColorOccurrence.Length-1
            //Clip lut[i]=0 out of [0..h.ColorOccurrence.Length-1] interval
            for (int lutIndex = 0; lutIndex < h.ColorOccurrence.Length; lutIndex++)
            {
                // Bins at or below minLevel map to 0 and bins at or above maxLevel map to the top
                // value. If the two levels meet or cross, every bin falls into one of these two
                // cases.
                if (lutIndex <= minLevel)
                {
                    outputLut[lutIndex] = 0;
                    continue;
                }
                if (lutIndex >= maxLevel)
                {
                    outputLut[lutIndex] = h.ColorOccurrence.Length - 1;
                    continue;
                }
                //(previousLut[F] - minLevel) / (maxLevel - minLevel) = lut[F]/255;
                int newLut = ((lutIndex - minLevel) * (h.ColorOccurrence.Length - 1)) / (maxLevel - minLevel - 1);

                if (newLut > h.ColorOccurrence.Length - 1)
                    newLut = h.ColorOccurrence.Length - 1;
                if (newLut < 0)
                    newLut = 0;

                outputLut[lutIndex] = newLut;
            }

            return outputLut;
        }

        /// <summary>
        /// Counts how many pixels hold each R, G and B value in three 256-bin histograms. Byte
        /// values index the bins directly.
        /// </summary>
        Histogram[] BuildRGBHistograms()
        {
            Histogram[] result = new Histogram[3];

            result[0] = new Histogram();
            result[1] = new Histogram();
            result[2] = new Histogram();

            for (int i = 0; i < data.Length; i++)
            {
                result[0].ColorOccurrence[data[i].R]++;
                result[1].ColorOccurrence[data[i].G]++;
                result[2].ColorOccurrence[data[i].B]++;
            }

            result[0].pixelsCount = data.Length;
            result[1].pixelsCount = data.Length;
            result[2].pixelsCount = data.Length;

            // Credits the whole pass at once, one operation per pixel, and reports it.
            OpsDone += estOpsBuildRGBHistograms();
            RegisterProgress();

            return result;
        }

        Histogram[] BuildHSLHistograms()
        {
            Histogram[] result = new Histogram[3];

            result[0] = new Histogram(510);//Hue values range from 0 to 360, but for greater precision, we use 0 to 510 scala
            result[1] = new Histogram();
            result[2] = new Histogram();

            int h;
            byte s, l;
            for (int i = 0; i < data.Length; i++)
            {
                // The integer overload truncates hue to 0..510 and saturation and lightness to
                // bytes, and these index the three histograms directly.
                data[i].ToHSL(out h, out s, out l);

                result[0].ColorOccurrence[h]++;
                result[1].ColorOccurrence[s]++;
                result[2].ColorOccurrence[l]++;

                // Counts the conversion plus the histogram update for each pixel, and reports only
                // once the throttle step is exceeded.
                OpsDone += kOpsToHSL + 1;
                if (OpsDone - LastProgress > kProgressStep)
                    RegisterProgress();
            }
            result[0].pixelsCount = data.Length;
            result[1].pixelsCount = data.Length;
            result[2].pixelsCount = data.Length;

            return result;
        }

        /// <summary>
        /// Sums the three RGB histograms bin by bin, so each pixel is counted three times while
        /// pixelsCount stays the number of pixels. ClipHistogram's threshold is therefore measured
        /// against N, not against the 3N channel values summed here.
        /// </summary>
        Histogram BuildMonochromaticHistogram()
        {
            Histogram result = new Histogram();

            Histogram[] rgb = BuildRGBHistograms();
            for (int i = 0; i < result.ColorOccurrence.Length; i++)
            {
                result.ColorOccurrence[i] += rgb[0].ColorOccurrence[i];
                result.ColorOccurrence[i] += rgb[1].ColorOccurrence[i];
                result.ColorOccurrence[i] += rgb[2].ColorOccurrence[i];
            }
            result.pixelsCount = rgb[0].pixelsCount;

            // This adds zero, because the two estimates are equal. The RGB pass has already
            // credited its own work.
            OpsDone += estOpsBuildMonochromaticHistogram() - estOpsBuildRGBHistograms();
            RegisterProgress();

            return result;
        }

        public BitmapEx(Bitmap source)
        {
            //Copy the image data from the source Bitmap to the internal linear format.
            //Warning to keep the pixelformat on the images same
            //or the result will be unpredictable.
            originalBitmap = source;

            // One ColorEx per pixel, row-major with no padding. The locked buffer differs: its
            // Stride can be larger than Width * 3.
            data = new ColorEx[source.Width * source.Height];

            // Locking as Format24bppRgb makes GDI+ hand over 24bpp data whatever the source format
            // is. Within each pixel the memory order is B, G, R, which is the order read below.
            BitmapData bd = source.LockBits(new Rectangle(0, 0, source.Width, source.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            int bytesPerPixel = 3;
            for (int y = 0; y < bd.Height; y++)
            {
                for (int x = 0; x < bd.Width; x++)
                {
                    this.data[y * bd.Width + x].B = Marshal.ReadByte(bd.Scan0, bd.Stride * y + bytesPerPixel * x);
                    this.data[y * bd.Width + x].G = Marshal.ReadByte(bd.Scan0, bd.Stride * y + bytesPerPixel * x + 1);
                    this.data[y * bd.Width + x].R = Marshal.ReadByte(bd.Scan0, bd.Stride * y + bytesPerPixel * x + 2);
                }
            }

            // data now holds its own copy of the pixels. originalBitmap is kept only for its width
            // and height in ToBitmap.
            source.UnlockBits(bd);
        }

        public Bitmap ToBitmap()
        {
            // The output is always 24bpp, whatever the source format, and takes its size from the
            // bitmap given to the constructor.
            Bitmap result = new Bitmap(originalBitmap.Width, originalBitmap.Height, PixelFormat.Format24bppRgb);

            BitmapData bd = result.LockBits(new Rectangle(0, 0, result.Width, result.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb);
            int bytesPerPixel = 3;
            for (int y = 0; y < bd.Height; y++)
            {
                for (int x = 0; x < bd.Width; x++)
                {
                    // Writes in the same B, G, R order and Stride-based addressing the constructor
                    // used for reading.
                    Marshal.WriteByte(bd.Scan0, bd.Stride * y + bytesPerPixel * x, this.data[y * bd.Width + x].B);
                    Marshal.WriteByte(bd.Scan0, bd.Stride * y + bytesPerPixel * x + 1, this.data[y * bd.Width + x].G);
                    Marshal.WriteByte(bd.Scan0, bd.Stride * y + bytesPerPixel * x + 2, this.data[y * bd.Width + x].R);
                }
            }

            result.UnlockBits(bd);

            return result;
        }

        /// <summary>
        /// Builds a separate table for each channel with 0.1% clipping, so each channel is
        /// stretched on its own and the colour balance can shift.
        /// </summary>
        public void AutoLevels()
        {
            ProgressBegin(OperationTypeEnum.AutoLevels);

            Histogram[] hists = BuildRGBHistograms();
            int[] t_R = ClipHistogram(hists[0], 0.1);
            int[] t_G = ClipHistogram(hists[1], 0.1);
            int[] t_B = ClipHistogram(hists[2], 0.1);

            for (int i = 0; i < data.Length; i++)
            {
                data[i].R = (byte)t_R[data[i].R];
                data[i].G = (byte)t_G[data[i].G];
                data[i].B = (byte)t_B[data[i].B];
            }

            // Credits the remap loop, N operations, as this operation's estimate minus the
            // histogram part already added.
            OpsDone += estOpsAutoLevels() - estOpsBuildRGBHistograms();
            ProgressEnd();
        }

        public void AutoContrast()
        {
            AutoContrast(0.5);
        }

        /// <summary>
        /// clip is a percentage of pixels cut at each end, so 0.5 means 0.5%, not half. When called
        /// inside AutoWhiteBalance, ProgressBegin only raises the depth and keeps the outer totals.
        /// </summary>
        public void AutoContrast(double clip)
        {
            ProgressBegin(OperationTypeEnum.AutoContrast);

            Histogram monochromaticHist = BuildMonochromaticHistogram();
            int[] t = ClipHistogram(monochromaticHist, clip);

            for (int i = 0; i < data.Length; i++)
            {
                data[i].R = (byte)t[data[i].R];
                data[i].G = (byte)t[data[i].G];
                data[i].B = (byte)t[data[i].B];
            }

            OpsDone += estOpsAutoContrast() - estOpsBuildMonochromaticHistogram();
            ProgressEnd();
        }

        public void AutoColors()
        {
            ProgressBegin(OperationTypeEnum.AutoColors);

            Histogram[] histograms = BuildHSLHistograms();

            // Reports once after the histogram pass, since that pass reports only when the
            // throttle step is exceeded.
            RegisterProgress();
            //Exclude and adjust some percentage of color from Luminance and Value
            int[] tL = ClipHistogram(histograms[2], 0.1);
            // Saturation is clipped ten times more lightly than lightness. Hue is not remapped and
            // is only passed back through.
            int[] tS = ClipHistogram(histograms[1], 0.01);

            for (int i = 0; i < data.Length; i++)
            {
                int h;
                byte s, l;
                data[i].ToHSL(out h, out s, out l);
                //Convert back, remapping color S and L bytes through clipped histograms in the process.
                data[i].FromHSL(h / 510.0, tS[s] / 255.0, tL[l] / 255.0);

                // Matches the per-pixel share of estOpsAutoColors, so this loop ends with OpsDone
                // equal to OpsTotal.
                OpsDone += kOpsToHSL + kOpsFromHSL;
                if (OpsDone - LastProgress > kProgressStep)
                    RegisterProgress();
            }

            ProgressEnd();
        }

        public void AutoWhiteBalance()
        {
            ProgressBegin(OperationTypeEnum.AutoWhiteBalance);

            double avgA = 0;
            double avgB = 0;

            //Find an average colors of this scene,
            //then remove it from every pixel, weighted by the pixel's lightness.

            for (int i = 0; i < data.Length; i++)
            {
                double L, a, b;
                data[i].ToLab(out L, out a, out b); //100
                avgA += a;
                avgB += b;

                OpsDone += kOpsToLab;
                if (OpsDone - LastProgress > kProgressStep)
                    RegisterProgress();
            }

            // Mean a and b over all pixels. A neutral scene averages near 0 and is barely changed.
            avgA /= data.Length;
            avgB /= data.Length;

            //Adjust colors to desaturate the colors according to average hue in the picture.
            for (int i = 0; i < data.Length; i++)
            {
                double L, a, b;
                // The pixel is converted again instead of reusing the first pass, which is why the
                // estimate counts two ToLab passes.
                data[i].ToLab(out L, out a, out b); //100
                // The correction scales with lightness and overshoots the mean by 10%. With avgA =
                // 5 and a pixel at L = 50, a_corrn = -5 * 0.5 * 1.1 = -2.75. Pixels near L = 0 are
                // barely moved.
                double a_corrn = -avgA * (L / 100.0) * 1.1;
                double b_corrn = -avgB * (L / 100.0) * 1.1;

                data[i].FromLab(L, a + a_corrn, b + b_corrn); //100

                OpsDone += kOpsToLab + kOpsFromLab;
                if (OpsDone - LastProgress > kProgressStep)
                    RegisterProgress();
            }

            //Normalize white color for the picture and adjust levels once again.
            AutoContrast(0.3);
            // The AutoContrast above ran at depth 2 and added its work to this operation's total.
            // This end brings the depth back to 0 and raises the single Done.
            ProgressEnd();
        }
    }
    /// <summary>
    /// Counts per bin value plus the number of pixels counted. The default has 256 bins for byte
    /// channels, and the sized constructor allows other ranges, such as 510 hue bins.
    /// </summary>
    internal class Histogram
    {
        public int[] ColorOccurrence;
        /// <summary>
        /// The number of pixels the counts came from, used by ClipHistogram for its threshold. It
        /// can differ from the sum of the bins, as in the monochromatic histogram.
        /// </summary>
        public int pixelsCount = 0;
        public Histogram(int size)
        {
            ColorOccurrence = new int[size];
        }
        /// <summary>
        /// Builds the histogram that a lookup table would produce: the count in bin i is added to
        /// bin lut[i], so several source bins can merge into one. Every lut value has to be a valid
        /// index into an array the same length as the source.
        /// </summary>
        public Histogram(Histogram hist, int[] lut)
        {
            this.pixelsCount = hist.pixelsCount;
            ColorOccurrence = new int[hist.ColorOccurrence.Length];

            for (int i = 0; i < hist.ColorOccurrence.Length; i++)
            {
                ColorOccurrence[lut[i]] += hist.ColorOccurrence[i];
            }
        }
        public Histogram()
        {
            ColorOccurrence = new int[256];
        }
    }

    /// <summary>
    /// One pixel as three bytes, with conversions to and from HSL, XYZ and Lab that read or
    /// overwrite R, G and B.
    /// </summary>
    internal struct ColorEx
    {
        public byte R, G, B;

        public byte GetIntensity()
        {
            // The weights sum to 65536, so the shift by 16 divides by their total and the result
            // stays between 0 and 255. White gives 255 * 65536 >> 16 = 255.
            return (byte)((7471 * B + 38470 * G + 19595 * R) >> 16);
        }

        /// <summary>
        /// Returns H, S and L in the range 0 to 1, where H is the fraction of the hue circle with
        /// red at 0.
        /// </summary>
        public void ToHSL(out double H, out double S, out double L)
        {
            //http://www.easyrgb.com/math.php?MATH=M18#text18
            //This section has a color space converter.
            H = 0;
            S = 0;
            L = 0;
            double Rt;
            double Gt;
            double Bt;
            double varMin;
            double varMax;
            double varMaxRb;
            double delMax;

            Rt = R / 255d;
            Gt = G / 255d;
            Bt = B / 255d;

            varMin = Math.Min(Rt, Math.Min(Gt, Bt));
            varMax = Math.Max(Rt, Math.Max(Gt, Bt));
            delMax = varMax - varMin;

            L = (varMax + varMin) / 2;

            // Grey pixels have equal channels, so H and S stay 0 and only L is set.
            if (delMax == 0)
                return;

            if (L < 0.5)
                S = delMax / (varMax + varMin);
            else
                S = delMax / (2 - varMax - varMin);

            varMaxRb = ((varMax - Rt) / 6d + (delMax / 2d)) / delMax;
            double varMaxGb = ((varMax - Gt) / 6d + (delMax / 2d)) / delMax;
            double varMaxBb = ((varMax - Bt) / 6d + (delMax / 2d)) / delMax;

            // For pure red, varMax = 1 and delMax = 1, and varMaxGb and varMaxBb are both 0.667,
            // so H = 0, S = 1 and L = 0.5.
            if (Rt == varMax)
                H = varMaxBb - varMaxGb;
            else if (Gt == varMax)
                H = 1d / 3d + varMaxRb - varMaxBb;
            else if (Bt == varMax)
                H = 2d / 3d + varMaxGb - varMaxRb;

            if (H < 0d)
                H += 1d;

            if (H > 1d)
                H -= 1;
        }

        /// <summary>
        /// Scales by truncation: hue to 0..510, and S and L to 0..255. For example, L0 = 0.5 gives
        /// 127.
        /// </summary>
        public void ToHSL(out int H, out byte S, out byte L)
        {
            double H0, S0, L0;
            ToHSL(out H0, out S0, out L0);
            H = (int)(510d * (H0));
            S = (byte)(255 * S0);
            L = (byte)(255 * L0);
        }

        /// <summary>
        /// Wraps vH back into 0..1 once, then returns the piecewise channel value: a rising ramp, a
        /// plateau at v2, a falling ramp, and v1 for the rest of the circle.
        /// </summary>
        private double Hue_2_RGB(double v1, double v2, double vH)
        {
            if (vH < 0d)
                vH += 1d;

            if (vH > 1d)
                vH -= 1;

            if ((6d * vH) < 1d)
                return (v1 + (v2 - v1) * 6d * vH);

            if ((2d * vH) < 1d)
                return (v2);

            if ((3d * vH) < 2d)
                return (v1 + (v2 - v1) * ((2d / 3d) - vH) * 6d);

            return v1;
        }

        /// <summary>
        /// Inverse of the double ToHSL, expecting H, S and L in 0..1. For H = 0, S = 1, L = 0.5:
        /// var_2 = 1 and var_1 = 0, and the three Hue_2_RGB calls give 255, 0, 0, so red
        /// round-trips.
        /// </summary>
        public void FromHSL(double H, double S, double L)
        {
            //Check for gray color.
            if (S == 0)
            {
                R = (byte)(L * 255d);
                G = (byte)(L * 255d);
                B = (byte)(L * 255d);
                return;
            }

            double var_2;
            double var_1;

            if (L < 0.5)
                var_2 = L * (1d + S);
            else
                var_2 = (L + S) - (S * L);

            var_1 = 2d * L - var_2;

            R = (byte)(255 * Hue_2_RGB(var_1, var_2, H + (1d / 3d)));
            G = (byte)(255 * Hue_2_RGB(var_1, var_2, H));
            B = (byte)(255 * Hue_2_RGB(var_1, var_2, H - (1d / 3d)));
        }

        /// <summary>
        /// Removes the sRGB gamma from each channel, scales it to 0..100, and applies the
        /// sRGB-to-XYZ matrix. White gives Y of about 100.
        /// </summary>
        public void ToXYZ(out double x, out double y, out double z)
        {
            double RF, GF, BF;

            RF = R / 255d;
            GF = G / 255d;
            BF = B / 255d;

            if (RF > 0.04045)
                RF = Math.Pow((RF + 0.055) / 1.055, 2.4);
            else
                RF /= 12.92;

            if (GF > 0.04045)
                GF = Math.Pow((GF + 0.055) / 1.055, 2.4);
            else
                GF /= 12.92;

            if (BF > 0.04045)
                BF = Math.Pow((BF + 0.055) / 1.055, 2.4);
            else
                BF /= 12.92;

            RF *= 100;
            GF *= 100;
            BF *= 100;

            x = RF * 0.4124 + GF * 0.3576 + BF * 0.1805;
            y = RF * 0.2126 + GF * 0.7152 + BF * 0.0722;
            z = RF * 0.0193 + GF * 0.1192 + BF * 0.9505;
        }

        /// <summary>
        /// Inverse of ToXYZ: applies the XYZ-to-sRGB matrix, then sRGB gamma.
        /// </summary>
        public void FromXYZ(double x, double y, double z)
        {
            double modX, modY, modZ;

            modX = x / 100d;
            modY = y / 100d;
            modZ = z / 100d;

            double RF = modX * 3.2406 + modY * -1.5372 + modZ * -0.4986;
            double GF = modX * -0.9689 + modY * 1.8758 + modZ * 0.0415;
            double BF = modX * 0.0557 + modY * -0.2040 + modZ * 1.0570;

            if (RF > 0.0031308)
                RF = 1.055 * (Math.Pow(RF, (1 / 2.4))) - 0.055;
            else
                RF = 12.92 * RF;

            if (GF > 0.0031308)
                GF = 1.055 * (Math.Pow(GF, (1 / 2.4))) - 0.055;
            else
                GF = 12.92 * GF;

            if (BF > 0.0031308)
                BF = 1.055 * (Math.Pow(BF, (1 / 2.4))) - 0.055;
            else
                BF = 12.92 * BF;

            // The matrix can yield values outside 0..1 for colours the Lab edits push outside the
            // RGB range. Clamping keeps 255 * RF within byte range before the cast.
            if (RF > 1)
                RF = 1;
            if (GF > 1)
                GF = 1;
            if (BF > 1)
                BF = 1;

            if (RF < 0)
                RF = 0;
            if (GF < 0)
                GF = 0;
            if (BF < 0)
                BF = 0;

            R = (byte)(255 * RF);
            G = (byte)(255 * GF);
            B = (byte)(255 * BF);
        }

        /// <summary>
        /// Converts XYZ to CIE Lab relative to the D65 reference white given below.
        /// </summary>
        public void XYZToLab(double x, double y, double z, out double L, out double a, out double b)
        {
            //Reference-white
            double Xr = 95.047;
            double Yr = 100;
            double Zr = 108.883;
            double modX = x / Xr;
            double modY = y / Yr;
            double modZ = z / Zr;

            // Values at or below 0.008856 use the linear segment instead of the cube root.
            if (modX > 0.008856)
                modX = Math.Pow(modX, 1 / 3d);
            else
                modX = 7.787 * modX + 16d / 116;

            if (modY > 0.008856)
                modY = Math.Pow(modY, 1 / 3d);
            else
                modY = 7.787 * modY + 16d / 116;

            if (modZ > 0.008856)
                modZ = Math.Pow(modZ, 1 / 3d);
            else
                modZ = 7.787 * modZ + 16d / 116;

            // L runs from 0 to 100. a and b are signed and are 0 for a neutral grey.
            L = 116 * modY - 16;
            a = 500 * (modX - modY);
            b = 200 * (modY - modZ);
        }

        /// <summary>
        /// Inverse of XYZToLab. Results are capped at the reference white from above only; FromXYZ
        /// clamps afterwards in RGB.
        /// </summary>
        public void LabToXYZ(double L, double a, double b, out double x, out double y, out double z)
        {
            double Xr = 95.047;
            double Yr = 100;
            double Zr = 108.883;
            double yr = (L + 16) / 116;
            double xr = a / 500 + yr;
            double zr = yr - b / 200;

            if (Math.Pow(yr, 3) > 0.008856)
                yr = Math.Pow(yr, 3);
            else
                yr = (yr - 16d / 116) / 7.787;

            if (Math.Pow(xr, 3) > 0.008856)
                xr = Math.Pow(xr, 3);
            else
                xr = (xr - 16d / 116) / 7.787;

            if (Math.Pow(zr, 3) > 0.008856)
                zr = Math.Pow(zr, 3);
            else
                zr = (zr - 16d / 116) / 7.787;

            x = Xr * xr;
            y = Yr * yr;
            z = Zr * zr;

            x = Math.Min(x, Xr);
            y = Math.Min(y, Yr);
            z = Math.Min(z, Zr);
        }

        /// <summary>
        /// Composes the two steps: RGB to XYZ, then XYZ to Lab.
        /// </summary>
        public void ToLab(out double L, out double a, out double b)
        {
            double x, y, z;

            ToXYZ(out x, out y, out z);
            XYZToLab(x, y, z, out L, out a, out b);
        }

        /// <summary>
        /// Reverses ToLab and overwrites R, G and B. Lab values outside the RGB range end up
        /// clamped.
        /// </summary>
        public void FromLab(double L, double a, double b)
        {
            double x, y, z;

            LabToXYZ(L, a, b, out x, out y, out z);
            FromXYZ(x, y, z);
        }
    }
}
