// Stand-in for Nevron.NChartServer.NChartServerControl (outside Nevron chart assemblies), written
// from the callers in this tree: the chart control with one chart and one legend; ImageExport draws
// them with ChartPainter and writes the image.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Web.UI.WebControls;
using Nevron.GraphicsCore;
using Nevron.NChart;
using Nevron.Standard;

namespace Nevron.NChartServer
{
    public class NChartSettings
    {
        public RenderDevice RenderDevice { get; set; }

        public bool EnableAntialiasing { get; set; }

        public bool EnableJittering { get; set; }

        public int JitteringSteps { get; set; }
    }

    public class NChartBackground
    {
        private readonly NFillEffect _fillEffect = new NFillEffect(Color.White);

        public NFillEffect FillEffect
        {
            get { return _fillEffect; }
        }

        public NStandardFrame StandardFrame { get; set; }
    }

    public class NImageExport
    {
        private readonly NChartServerControl _control;

        internal NImageExport(NChartServerControl control)
        {
            _control = control;
        }

        /// <summary>Draws the chart over the whole bitmap.</summary>
        public void RenderToBitmap(Bitmap bitmap)
        {
            using (Graphics graphics = Graphics.FromImage(bitmap))
                new ChartPainter(_control, graphics, bitmap.Size).Paint();
        }

        /// <summary>
        /// The transparent argument is ignored in this stub; in Nevron Chart it asks for a
        /// transparent background in the saved image.
        /// </summary>
        public void SaveToImageFile(string fileName, Size size, PixelFormat pixelFormat, ImageFormat format, int quality, bool transparent)
        {
            using (Bitmap bitmap = Render(size, pixelFormat))
                Save(bitmap, fileName, format, quality);
        }

        /// <summary>Writes an SVG holding the chart as an embedded JPEG image, gzip-compressed when compress is true.</summary>
        public void SaveToSVGFile(string fileName, Size size, bool compress, NSVGRenderSettings settings)
        {
            // This stub always turns the whole chart into one JPEG image and ignores
            // EmbedImagesInSVG, EmbeddedImageDescription and EnableInteractivity, while Nevron
            // Chart's SVG export writes the chart as vector shapes.
            string image;
            using (Bitmap bitmap = Render(size, PixelFormat.Format24bppRgb))
            using (MemoryStream jpeg = new MemoryStream())
            {
                Save(bitmap, jpeg, ImageFormat.Jpeg, 90);
                image = Convert.ToBase64String(jpeg.ToArray());
            }
            StringBuilder svg = new StringBuilder();
            svg.AppendFormat("<svg xmlns=\"http://www.w3.org/2000/svg\" xmlns:xlink=\"http://www.w3.org/1999/xlink\" width=\"{0}\" height=\"{1}\" viewBox=\"0 0 {0} {1}\"", size.Width, size.Height);
            if (settings != null && settings.Attributes != null)
                foreach (DictionaryEntry attribute in settings.Attributes)
                    svg.AppendFormat(" {0}=\"{1}\"", attribute.Key, System.Security.SecurityElement.Escape(Convert.ToString(attribute.Value)));
            svg.AppendFormat("><image width=\"{0}\" height=\"{1}\" xlink:href=\"data:image/jpeg;base64,{2}\"/></svg>", size.Width, size.Height, image);
            byte[] data = Encoding.UTF8.GetBytes(svg.ToString());
            using (Stream file = File.Create(fileName))
            {
                if (!compress)
                    file.Write(data, 0, data.Length);
                else
                    using (GZipStream zip = new GZipStream(file, CompressionMode.Compress))
                        zip.Write(data, 0, data.Length);
            }
        }

        private Bitmap Render(Size size, PixelFormat pixelFormat)
        {
            Bitmap bitmap = new Bitmap(size.Width, size.Height, pixelFormat);
            RenderToBitmap(bitmap);
            return bitmap;
        }

        private static void Save(Bitmap bitmap, string fileName, ImageFormat format, int quality)
        {
            using (Stream file = File.Create(fileName))
                Save(bitmap, file, format, quality);
        }

        private static void Save(Bitmap bitmap, Stream stream, ImageFormat format, int quality)
        {
            if (!format.Equals(ImageFormat.Jpeg))
            {
                bitmap.Save(stream, format);
                return;
            }
            foreach (ImageCodecInfo codec in ImageCodecInfo.GetImageEncoders())
                if (codec.FormatID == format.Guid)
                {
                    EncoderParameters parameters = new EncoderParameters(1);
                    parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, quality);
                    bitmap.Save(stream, codec, parameters);
                    return;
                }
            bitmap.Save(stream, format);
        }
    }

    public class NChartServerControl : WebControl
    {
        private readonly NChartSettings _settings = new NChartSettings();
        private readonly NChartBackground _background = new NChartBackground();
        private readonly NChartCollection _charts = new NChartCollection { new Nevron.NChart.NChart() };
        private readonly NLegendCollection _legends = new NLegendCollection { new NLegend() };
        private readonly NImageExport _imageExport;

        public NChartServerControl()
        {
            _imageExport = new NImageExport(this);
            Width = Unit.Pixel(400);
            Height = Unit.Pixel(300);
        }

        public NChartSettings Settings
        {
            get { return _settings; }
        }

        public NChartBackground Background
        {
            get { return _background; }
        }

        public NChartCollection Charts
        {
            get { return _charts; }
        }

        public NLegendCollection Legends
        {
            get { return _legends; }
        }

        public NImageExport ImageExport
        {
            get { return _imageExport; }
        }
    }
}
