/*
 * Stands for a folder in a remote directory listing, replacing the base class's "file.gif" image
 * name.
 */
namespace SSWeb.HelperClasses
{
    public class RemoteServerDirectory : RemoteServerResource
    {
        public override string GetImageFile()
        {
            return @"";
        }
    }
}
