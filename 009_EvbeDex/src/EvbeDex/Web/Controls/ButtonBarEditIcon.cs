namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Button bar icon preset to the Edit text and image.
    /// </summary>
    public class ButtonBarEditIcon : ButtonBarIcon
    {
        public ButtonBarEditIcon()
        {
            ResourceIDGlobal = "@Edit";
            ImageFile = "ButtonBar/Edit.png";
        }
    }
}
