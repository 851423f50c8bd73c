// Stand-in for AForge.Imaging (AForge.Imaging.dll), which NuGet does not serve here.
// Only the members that 018_OCLibrary (OCBitmapParser) calls: ColorFiltering (RGB range fill),
// BlobCounter (8-connected labelling of non-black pixels, size filter, blob edge points) and Blob.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace AForge.Imaging
{
    /// <summary>Pixel access shared by the filter and the blob counter (8, 24 and 32 bpp).</summary>
    internal static class Pixels
    {
        internal static int BytesPerPixel(PixelFormat format)
        {
            switch (format)
            {
                case PixelFormat.Format8bppIndexed: return 1;
                case PixelFormat.Format24bppRgb: return 3;
                case PixelFormat.Format32bppRgb:
                case PixelFormat.Format32bppArgb:
                case PixelFormat.Format32bppPArgb: return 4;
                default: throw new ArgumentException("Unsupported pixel format: " + format);
            }
        }

        /// <summary>Copies the locked rows into a managed array (stride padding kept).</summary>
        internal static byte[] Read(BitmapData data)
        {
            byte[] buffer = new byte[System.Math.Abs(data.Stride) * data.Height];
            Marshal.Copy(data.Scan0, buffer, 0, buffer.Length);
            return buffer;
        }

        internal static void Write(BitmapData data, byte[] buffer)
        {
            Marshal.Copy(buffer, 0, data.Scan0, buffer.Length);
        }
    }

    /// <summary>A connected object found by <see cref="BlobCounter"/>.</summary>
    public class Blob
    {
        public int ID { get; internal set; }
        public Rectangle Rectangle { get; internal set; }
        public int Area { get; internal set; }

        internal Blob(int id)
        {
            ID = id;
        }
    }

    /// <summary>
    /// Labels the objects of an image: every pixel with a channel above 0 belongs to an object,
    /// pixels touching by side or corner belong to the same one. With FilterBlobs, objects narrower
    /// than MinWidth or lower than MinHeight are dropped.
    /// </summary>
    public class BlobCounter
    {
        public bool FilterBlobs { get; set; }
        public int MinWidth { get; set; } = 1;
        public int MinHeight { get; set; } = 1;

        private int[] labels = new int[0];
        private int width;
        private int height;
        private readonly List<Blob> blobs = new List<Blob>();

        public void ProcessImage(BitmapData imageData)
        {
            width = imageData.Width;
            height = imageData.Height;
            int bpp = Pixels.BytesPerPixel(imageData.PixelFormat);
            int stride = imageData.Stride;
            byte[] buffer = Pixels.Read(imageData);

            bool[] foreground = new bool[width * height];
            for (int y = 0; y < height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    int k = y * stride + x * bpp;
                    bool on = buffer[k] > 0;
                    if (bpp >= 3) on = on || buffer[k + 1] > 0 || buffer[k + 2] > 0;
                    foreground[y * width + x] = on;
                }
            }

            labels = new int[width * height];
            blobs.Clear();
            var stack = new Stack<int>();
            int next = 0;
            for (int start = 0; start < labels.Length; start++)
            {
                if (!foreground[start] || labels[start] != 0) continue;
                next++;
                int minX = int.MaxValue, minY = int.MaxValue, maxX = -1, maxY = -1, area = 0;
                labels[start] = next;
                stack.Push(start);
                while (stack.Count > 0)
                {
                    int p = stack.Pop();
                    int px = p % width, py = p / width;
                    area++;
                    if (px < minX) minX = px;
                    if (px > maxX) maxX = px;
                    if (py < minY) minY = py;
                    if (py > maxY) maxY = py;
                    for (int dy = -1; dy <= 1; dy++)
                    {
                        int ny = py + dy;
                        if (ny < 0 || ny >= height) continue;
                        for (int dx = -1; dx <= 1; dx++)
                        {
                            int nx = px + dx;
                            if (nx < 0 || nx >= width) continue;
                            int q = ny * width + nx;
                            if (foreground[q] && labels[q] == 0)
                            {
                                labels[q] = next;
                                stack.Push(q);
                            }
                        }
                    }
                }
                var blob = new Blob(next)
                {
                    Rectangle = new Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1),
                    Area = area
                };
                if (FilterBlobs && (blob.Rectangle.Width < MinWidth || blob.Rectangle.Height < MinHeight)) continue;
                blobs.Add(blob);
            }
        }

        /// <summary>The objects of the last processed image, in scan order.</summary>
        public Blob[] GetObjectsInformation()
        {
            return blobs.ToArray();
        }

        /// <summary>
        /// Outline points of a blob: the first and last pixel of the blob in each of its rows and in
        /// each of its columns, each point once.
        /// </summary>
        public List<IntPoint> GetBlobsEdgePoints(Blob blob)
        {
            var result = new List<IntPoint>();
            var seen = new HashSet<long>();
            Rectangle r = blob.Rectangle;
            for (int y = r.Top; y < r.Bottom; y++)
            {
                int first = -1, last = -1;
                for (int x = r.Left; x < r.Right; x++)
                {
                    if (labels[y * width + x] != blob.ID) continue;
                    if (first < 0) first = x;
                    last = x;
                }
                if (first < 0) continue;
                Add(result, seen, first, y);
                Add(result, seen, last, y);
            }
            for (int x = r.Left; x < r.Right; x++)
            {
                int first = -1, last = -1;
                for (int y = r.Top; y < r.Bottom; y++)
                {
                    if (labels[y * width + x] != blob.ID) continue;
                    if (first < 0) first = y;
                    last = y;
                }
                if (first < 0) continue;
                Add(result, seen, x, first);
                Add(result, seen, x, last);
            }
            return result;
        }

        private static void Add(List<IntPoint> points, HashSet<long> seen, int x, int y)
        {
            if (seen.Add(((long)x << 32) | (uint)y)) points.Add(new IntPoint(x, y));
        }
    }
}

namespace AForge.Imaging.Filters
{
    /// <summary>
    /// Colour range filter: a pixel is in range when its red, green and blue values all lie in
    /// their ranges. With FillOutsideRange (the default) the pixels out of range are painted
    /// black, otherwise the pixels in range are.
    /// </summary>
    public class ColorFiltering
    {
        public IntRange Red { get; set; } = new IntRange(0, 255);
        public IntRange Green { get; set; } = new IntRange(0, 255);
        public IntRange Blue { get; set; } = new IntRange(0, 255);
        public bool FillOutsideRange { get; set; } = true;

        public void ApplyInPlace(BitmapData imageData)
        {
            int bpp = Pixels.BytesPerPixel(imageData.PixelFormat);
            if (bpp < 3) throw new ArgumentException("Colour filtering needs a 24 or 32 bpp image");
            byte[] buffer = Pixels.Read(imageData);
            for (int y = 0; y < imageData.Height; y++)
            {
                for (int x = 0; x < imageData.Width; x++)
                {
                    int k = y * imageData.Stride + x * bpp;
                    // GDI+ keeps the channels in blue, green, red order
                    bool inside = Red.IsInside(buffer[k + 2]) && Green.IsInside(buffer[k + 1]) && Blue.IsInside(buffer[k]);
                    if (inside != FillOutsideRange)
                    {
                        buffer[k] = 0;
                        buffer[k + 1] = 0;
                        buffer[k + 2] = 0;
                    }
                }
            }
            Pixels.Write(imageData, buffer);
        }
    }
}
