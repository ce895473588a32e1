using System;
using System.IO;
using System.Text;

namespace EvbeDex.Web.HttpHandlers
{
    /// <summary>
    /// Reads the files a handler is asked for: a semicolon-separated list where an entry ending
    /// in "/" is a folder (all its files of the extension, by name) and any other entry one file,
    /// the extension optional. Entries leading outside the root are skipped.
    /// </summary>
    internal static class HandlerFiles
    {
        public static string Read(string root, string list, string extension)
        {
            StringBuilder sb = new StringBuilder();
            string fullRoot = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            foreach (string item in (list ?? string.Empty).Split(';'))
            {
                string entry = item.Trim().Replace('\\', '/');
                if (entry.Length == 0)
                    continue;
                string path = Path.GetFullPath(Path.Combine(fullRoot, entry.Trim('/').Replace('/', Path.DirectorySeparatorChar)));
                if (!(path + Path.DirectorySeparatorChar).StartsWith(fullRoot, StringComparison.Ordinal))
                    continue;
                if (entry.EndsWith("/"))
                {
                    if (!Directory.Exists(path))
                        continue;
                    string[] files = Directory.GetFiles(path);
                    Array.Sort(files, StringComparer.OrdinalIgnoreCase);
                    foreach (string file in files)
                        if (file.EndsWith(extension, StringComparison.OrdinalIgnoreCase))
                            Append(sb, file);
                }
                else
                {
                    string file = path.EndsWith(extension, StringComparison.OrdinalIgnoreCase) ? path : path + extension;
                    if (File.Exists(file))
                        Append(sb, file);
                }
            }
            return sb.ToString();
        }

        private static void Append(StringBuilder sb, string file)
        {
            sb.Append(File.ReadAllText(file, Encoding.UTF8));
            sb.Append('\n');
        }

        /// <summary>
        /// A theme name from a query string, reduced to a plain folder name; "Default" when empty.
        /// </summary>
        public static string CleanTheme(string theme)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in theme ?? string.Empty)
                if (char.IsLetterOrDigit(c) || c == '_' || c == '-' || c == ' ')
                    sb.Append(c);
            return sb.Length > 0 ? sb.ToString() : "Default";
        }
    }
}
