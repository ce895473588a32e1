namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Button bar icon that shows only its image; the text is left as the tooltip. Without an
    /// image it falls back to showing the text.
    /// </summary>
    public class ButtonBarImageIcon : ButtonBarIcon
    {
        protected override bool ShowText
        {
            get { return ImageFile.Length == 0; }
        }
    }
}
