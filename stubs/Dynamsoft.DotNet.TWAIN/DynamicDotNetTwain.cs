// Stand-in for Dynamsoft Dynamic .NET TWAIN (the camera control 026_WebCam uses), which is commercial and not served.
// A camera is a device: this plain stand-in lists one camera source, shows a still test picture in the video
// container, and "acquires" a picture of the chosen resolution that SaveAsBMP writes. Only the members 026 calls.
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Dynamsoft.DotNet.TWAIN
{
    public class DynamicDotNetTwain : UserControl
    {
        private static readonly string[] Sources = { "WebCam stand-in" };
        private readonly List<Bitmap> images = new List<Bitmap>();
        private PictureBox container;
        private int rotation;
        private int source = -1;
        private bool open;

        // Settings the designer sets; they have no effect here.
        public string LicenseKeys { get; set; }
        public Enums.EnumSupportedDeviceType SupportedDeviceType { get; set; }
        public Color AnnotationFillColor { get; set; }
        public Pen AnnotationPen { get; set; }
        public Color AnnotationTextColor { get; set; }
        public Font AnnotationTextFont { get; set; }
        public int BackgroundColor { get; set; }
        public int BackgroundFillColor { get; set; }
        public bool IfShowCancelDialogWhenImageTransfer { get; set; }
        public bool IfShowPrintUI { get; set; }
        public bool IfThrowException { get; set; }
        public short LogLevel { get; set; }
        public Enums.EnumPDFConvertMode PDFConvertMode { get; set; }
        public uint PDFMarginBottom { get; set; }
        public uint PDFMarginLeft { get; set; }
        public uint PDFMarginRight { get; set; }
        public uint PDFMarginTop { get; set; }
        public uint PDFXConformance { get; set; }
        public string ProductFamily { get; set; }
        public bool VScrollBar { get; set; }

        // Picture settings of the open camera (0..255, as a plain UVC camera reports them).
        public int Brightness { get; set; } = 128;
        public int BrightnessDefaultValue => open ? 128 : 0;
        public int BrightnessMaxValue => open ? 255 : 0;
        public int BrightnessMinValue => 0;
        /// <summary>
        /// Contrast through WhiteBalance and the IfAuto flags are only stored, whereas the SDK
        /// hands them to the camera. Only Brightness reaches a picture, as the grey of its field.
        /// </summary>
        public int Contrast { get; set; } = 128;
        public int Gamma { get; set; } = 100;
        public int Hue { get; set; }
        public int Saturation { get; set; } = 128;
        public int Sharpness { get; set; } = 128;
        public int BklightComp { get; set; }
        public int Exposure { get; set; } = -6;
        public int WhiteBalance { get; set; } = 4600;
        public bool IfAutoBright { get; set; }
        public bool IfAutoContrast { get; set; }
        public bool IfAutoGamma { get; set; }
        public bool IfAutoHue { get; set; }
        public bool IfAutoSaturation { get; set; }
        public bool IfAutoSharpness { get; set; }
        public bool IfAutoBklightComp { get; set; }
        public bool IfAutoExposure { get; set; }
        public bool IfAutoWhiteBalance { get; set; }

        /// <summary>
        /// Always one source, whatever cameras are attached, where the SDK counts the installed
        /// devices.
        /// </summary>
        public short SourceCount => (short)Sources.Length;
        public string SourceNameItems(short index) => index >= 0 && index < Sources.Length ? Sources[index] : null;
        public string CurrentSourceName => source >= 0 ? Sources[source] : "";

        public bool SelectSourceByIndex(short index)
        {
            if (index < 0 || index >= Sources.Length) return false;
            source = index;
            return true;
        }

        public bool OpenSource()
        {
            open = source >= 0;
            ShowPreview();
            return open;
        }

        public bool CloseSource()
        {
            open = false;
            return true;
        }

        public void DisplayPropertyPage() { }

        public WebCamera.CamResolution ResolutionForCam { get; set; } = new WebCamera.CamResolution(640, 480);

        /// <summary>
        /// A fixed list of three sizes, built anew on each read, rather than the sizes the camera
        /// reports.
        /// </summary>
        public List<WebCamera.CamResolution> ResolutionForCamList => new List<WebCamera.CamResolution>
        {
            new WebCamera.CamResolution(640, 480), new WebCamera.CamResolution(1024, 768), new WebCamera.CamResolution(1280, 960)
        };

        public void SetVideoContainer(PictureBox box)
        {
            container = box;
            ShowPreview();
        }

        public void RotateVideo(Enums.EnumVideoRotateType type)
        {
            rotation = (int)type;
            ShowPreview();
        }

        /// <summary>
        /// All four arguments are ignored. Instead of placing a video window, it only sets the
        /// container to stretch the still picture to its size.
        /// </summary>
        public void ResizeVideoWindow(int x, int y, int width, int height)
        {
            if (container != null) container.SizeMode = PictureBoxSizeMode.StretchImage;
        }

        public bool AcquireImage()
        {
            if (!open) return false;
            images.Add(Picture(ResolutionForCam.Width, ResolutionForCam.Height));
            return true;
        }

        public void RemoveAllImages()
        {
            foreach (var b in images) b.Dispose();
            images.Clear();
        }

        public bool SaveAsBMP(string fileName, short index)
        {
            if (index < 0 || index >= images.Count) return false;
            // Through a FileStream, so the path goes through the runtime's file layer (MONO_IOMAP) like the program's own files.
            using (var f = System.IO.File.Create(fileName)) images[index].Save(f, ImageFormat.Bmp);
            return true;
        }

        // The still "camera view": a light field with a dark frame, turned as RotateVideo asks.
        private Bitmap Picture(int width, int height)
        {
            var b = new Bitmap(width, height);
            using (var g = Graphics.FromImage(b))
            {
                g.Clear(Color.FromArgb(Brightness, Brightness, Brightness));
                g.DrawRectangle(new Pen(Color.Black, width / 40f), width / 4, height / 4, width / 2, height / 2);
            }
            if (rotation == 1) b.RotateFlip(RotateFlipType.Rotate90FlipNone);
            if (rotation == 2) b.RotateFlip(RotateFlipType.Rotate180FlipNone);
            if (rotation == 3) b.RotateFlip(RotateFlipType.Rotate270FlipNone);
            return b;
        }

        private void ShowPreview()
        {
            if (container == null || !open) return;
            container.Image = Picture(ResolutionForCam.Width / 4, ResolutionForCam.Height / 4);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) RemoveAllImages();
            base.Dispose(disposing);
        }
    }

    namespace WebCamera
    {
        public class CamResolution
        {
            public CamResolution(int width, int height)
            {
                Width = width;
                Height = height;
            }

            public int Width { get; set; }
            public int Height { get; set; }
        }
    }

    namespace Enums
    {
        // SDT_TWAINDSM is frmMain's name, TWAINDSM_WIA frmMainR's (an older release of the SDK).
        public enum EnumSupportedDeviceType { SDT_TWAINDSM, TWAINDSM_WIA }

        public enum EnumPDFConvertMode { CM_RENDERALL, PDFT_TEXT_IMAGE_SEPERATED_MODE }

        public enum EnumVideoRotateType { Rotate_0, Rotate_90, Rotate_180, Rotate_270 }
    }
}
