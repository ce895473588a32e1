/*
 * Remote server resource shown with the file.gif image.
 */
namespace SSWeb.HelperClasses
{
    public class RemoteServerFile : RemoteServerResource
    {
        public override string GetImageFile()
        {
            return "file.gif";
        }
    }
}
