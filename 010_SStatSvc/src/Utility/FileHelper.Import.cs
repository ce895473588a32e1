/*
 * Builds a header of the given type and version with 32 empty reserved bytes.
 */
namespace SStatSvc.Utility
{
	public partial class StandardHeader {
		public StandardHeader(string fileType,int version) {
			FileType=fileType;
			Version=version;
			ReservedData=new byte[32];
		}
	}
}
