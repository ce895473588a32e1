using System.Web;

using EvbeDex.Common;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Button bar icon preset to the Delete text and image; a click asks for confirmation before
    /// it posts back.
    /// </summary>
    public class ButtonBarDeleteIcon : ButtonBarIcon
    {
        public ButtonBarDeleteIcon()
        {
            ResourceIDGlobal = "@Delete";
            ImageFile = "ButtonBar/Delete.png";
        }

        public override string GetClickScript()
        {
            string script = base.GetClickScript();
            if (ClientSideScriptOnClick.Length > 0 || script.Length == 0)
                return script;
            return "if (confirm('" + HttpUtility.JavaScriptStringEncode(ResourceManager.GetGlobalResourceString("@DeleteConfirm")) + "')) " + script;
        }
    }
}
