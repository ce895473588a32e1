/*
 * Reads a map-configuration XML file into an object that holds an image file name, ocean and
 * neutral source colors, and a map from bucket names to colors. Load needs a MapConfiguration root
 * element; without one, the object comes back with a null ImageFile, default colors and an empty
 * map. Every color string goes through ColorTranslator.FromHtml, which accepts forms such as
 * "#RRGGBB" or a named color.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Xml.Linq;

namespace SSWeb.HelperClasses.Files
{
    public class MapConfigFile
    {
        public string ImageFile;
        public Color SourceNeutralColor;
        public Color SourceOceanColor;
        /// <summary>
        /// Load replaces this whole map; the initializer keeps it non-null when the root element is
        /// missing.
        /// </summary>
        public Dictionary<string, Color> SourceColorMap = new Dictionary<string, Color>();

        public static MapConfigFile Load(string filename)
        {
            MapConfigFile newFile = new MapConfigFile();
            var config = XDocument.Load(filename).Element("MapConfiguration");
            if (config != null)
            {
                var node = config.Element("ImageFile");
                if (node != null)
                {
                    newFile.ImageFile = node.Value;
                }
                node = config.Element("SourceColorOcean");
                if (node != null)
                {
                    newFile.SourceOceanColor = ColorTranslator.FromHtml(node.Value);
                }
                node = config.Element("SourceColorNeutral");
                if (node != null)
                {
                    newFile.SourceNeutralColor = ColorTranslator.FromHtml(node.Value);
                }

                // ColorMap elements that lack either attribute are skipped without error.
                var colorCollection = from c in config.Elements("ColorMap")
                                      let bucket = c.Attribute("Bucket")
                                      let sourcecolor = c.Attribute("SourceColor")
                                      where bucket != null && sourcecolor != null
                                      select new
                                                 {
                                                     Bucket = bucket.Value,
                                                     SourceColor = sourcecolor.Value
                                                 };

                // ToDictionary throws on a repeated Bucket value, so one duplicate entry fails the
                // whole load.
                newFile.SourceColorMap = colorCollection.ToDictionary(c => c.Bucket, c => ColorTranslator.FromHtml(c.SourceColor));

                return newFile;
            }
            return newFile;
        }
    }
}
