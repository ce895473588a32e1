namespace RalveLia.Data.Events
{
	/// <summary>
	/// The numbers events are registered and fired under (see EventRegistration).
	/// </summary>
	public enum RalveLiaEventTypes
	{
		LicenseDeactivated = 600000,
		FolderPermissionsInvalid = 600001
	}
}
