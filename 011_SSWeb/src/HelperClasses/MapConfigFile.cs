/*
 * Reads a map configuration XML file with root MapConfiguration into an image file name, an ocean
 * colour, a neutral colour and a bucket-to-colour map. Colours are parsed with
 * ColorTranslator.FromHtml, so invalid colour text makes Load throw.
 */
namespace SSWeb.HelperClasses
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Xml.Linq;

    public class MapConfigFile
    {
        /// <summary>
        /// Null when the ImageFile element is absent.
        /// </summary>
        public string ImageFile;
        public Dictionary<string, Color> SourceColorMap = new Dictionary<string, Color>();
        /// <summary>
        /// Left as the default Color when its element is absent, as is SourceOceanColor.
        /// </summary>
        public Color SourceNeutralColor;
        public Color SourceOceanColor;

        public static MapConfigFile Load(string filename)
        {
            var mcf = new MapConfigFile();

            System.Xml.Linq.XDocument doc = System.Xml.Linq.XDocument.Load(filename);
            System.Xml.Linq.XElement parentElement = doc.Element("MapConfiguration");

            // With a missing or differently named root, every field keeps its default and the map
            // stays empty.
            if (parentElement != null)
            {
                System.Xml.Linq.XElement element = parentElement.Element("ImageFile");
                if (element != null)
                    mcf.ImageFile = element.Value;

                element = parentElement.Element("SourceColorOcean");
                if (element != null)
                    mcf.SourceOceanColor = System.Drawing.ColorTranslator.FromHtml(element.Value);

                element = parentElement.Element("SourceColorNeutral");
                if (element != null)
                    mcf.SourceNeutralColor = System.Drawing.ColorTranslator.FromHtml(element.Value);

                // ColorMap elements that lack either attribute are skipped rather than rejected.
                var SourceColorMaps =
                    from c in parentElement.Elements("ColorMap")
                    let bucket = c.Attribute("Bucket")
                    let sourcecolor = c.Attribute("SourceColor")
                    where bucket != null && sourcecolor != null
                    select new { Bucket = bucket.Value, SourceColor = sourcecolor.Value };

                // ToDictionary throws on a repeated Bucket value, and bucket keys are
                // case-sensitive. Example: Bucket="3" SourceColor="#FF0000" maps "3" to red.
                mcf.SourceColorMap = SourceColorMaps.ToDictionary(c => c.Bucket, c => System.Drawing.ColorTranslator.FromHtml(c.SourceColor));
            }

            return mcf;
        }
    }
}
