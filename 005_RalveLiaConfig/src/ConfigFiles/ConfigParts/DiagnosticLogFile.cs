namespace RalveLia.Config.ConfigFiles.ConfigParts {
	/// <summary>
	/// The service's diagnostic log; its debug levels log less as the value grows.
	/// </summary>
	public class DiagnosticLogFile {
		public enum DebugLevelEnum {
			DETAILED=1,
			NORMAL=10,
			EXCEPTIONS=99
		}
	}
}
