/*
 * Keeps a five-character code in the visitor's session under one key: RegenerateSessionCaptcha
 * replaces it, ProcessRequest draws it as a PNG (creating it if none exists yet), and
 * CaptchaMatches compares typed input with it. CaptchaImageUrl gives the handler address with a
 * changing query value. All three rely on the same session, which IRequiresSessionState makes
 * available to the handler request.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.SessionState;

namespace EvbeDex.Web.HttpHandlers
{
    /// <summary>
    /// Draws the captcha code kept in the visitor's session as a PNG image, and checks what the
    /// visitor typed against it.
    /// </summary>
    public class CaptchaImageHandler : IHttpHandler, IRequiresSessionState
    {
        public const string HandlerPath = "Captcha.axd";

        private const string SessionKey = "EvbeDex.Web.Captcha";

        // Letters and digits that cannot be mistaken for one another (no 0/O, 1/I/L).
        private const string Alphabet = "ABCDEFGHJKMNPQRSTUVWXYZ23456789";

        /// <summary>
        /// Any image already shown stops matching, because only the newest code is kept in the
        /// session.
        /// </summary>
        public static void RegenerateSessionCaptcha()
        {
            HttpContext.Current.Session[SessionKey] = NewCode(5);
        }

        public static string CaptchaImageUrl()
        {
            // The ticks only make each address new, so the browser does not show a cached image.
            return WebPath.VirtualAppPath + HandlerPath + "?r=" + DateTime.UtcNow.Ticks;
        }

        /// <summary>
        /// Case-insensitive; false when no code has been made for this session.
        /// </summary>
        public static bool CaptchaMatches(string code)
        {
            string expected = HttpContext.Current.Session[SessionKey] as string;
            // Only the input is trimmed, and case is ignored, so " r7kmn " matches a stored
            // "R7KMN".
            return !string.IsNullOrEmpty(expected) && code != null && string.Equals(code.Trim(), expected, StringComparison.OrdinalIgnoreCase);
        }

        private static string NewCode(int length)
        {
            byte[] bytes = new byte[length];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
                rng.GetBytes(bytes);
            StringBuilder sb = new StringBuilder(length);
            // Each random byte picks a letter by remainder over the 31 characters; for example,
            // byte 200 gives 200 % 31 = 14, which is 'R'.
            foreach (byte b in bytes)
                sb.Append(Alphabet[b % Alphabet.Length]);
            return sb.ToString();
        }

        public void ProcessRequest(HttpContext context)
        {
            string code = context.Session[SessionKey] as string;
            // An image requested before any code exists creates and stores one, so a later
            // CaptchaMatches has something to compare against.
            if (string.IsNullOrEmpty(code))
                context.Session[SessionKey] = code = NewCode(5);

            // This Random only scatters the noise lines and glyph placement; the code itself comes
            // from RandomNumberGenerator.
            Random random = new Random();
            using (Bitmap bitmap = new Bitmap(160, 50))
            using (Graphics g = Graphics.FromImage(bitmap))
            using (Font font = new Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold, GraphicsUnit.Pixel))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.Clear(Color.White);
                using (Pen pen = new Pen(Color.LightGray, 1))
                    for (int i = 0; i < 12; i++)
                        g.DrawLine(pen, random.Next(160), random.Next(50), random.Next(160), random.Next(50));
                for (int i = 0; i < code.Length; i++)
                {
                    GraphicsState state = g.Save();
                    // Characters sit 28 pixels apart starting at x=15, so five of them start at
                    // 15, 43, 71, 99 and 127, each dropped 10 to 17 pixels.
                    g.TranslateTransform(15 + i * 28, 10 + random.Next(8));
                    g.RotateTransform(random.Next(-15, 16));
                    g.DrawString(code[i].ToString(), font, Brushes.DarkSlateBlue, 0, 0);
                    // Restoring the saved state keeps each glyph's shift and rotation from adding
                    // to the next one's.
                    g.Restore(state);
                }
                context.Response.ContentType = "image/png";
                context.Response.Cache.SetCacheability(HttpCacheability.NoCache);
                using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
                {
                    bitmap.Save(ms, ImageFormat.Png);
                    ms.WriteTo(context.Response.OutputStream);
                }
            }
        }

        public bool IsReusable
        {
            // The handler keeps no instance fields, since all per-request data is local, so one
            // instance can serve many requests.
            get { return true; }
        }
    }
}
