using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RalveLia.Config.Events {
	/// <summary>
	/// How an alert reaches its owner: a popup reminder, a mail, a mail to an SMS gateway address.
	/// </summary>
	[Serializable]
	public class EventProfileEntity : EventEntityBase {
		/// <summary>
		/// A resource key ("@DefaultNotificationProfile") for the default profile.
		/// </summary>
		public string ProfileName="";
		public bool IsDefaultProfile;
		public string EmailAddress="";
		public string SmsAddress="";
		public string MsnAddress="";
		public bool DoPopup;
		public bool DoEmail;
		public bool DoSms;
		public bool DoMsn;

		/// <summary>
		/// The ways the profile delivers, such as "Popup, Email".
		/// </summary>
		[XmlIgnore]
		public string Type {
			get {
				List<string> types=new List<string>();
				if(DoPopup) types.Add("Popup");
				if(DoEmail) types.Add("Email");
				if(DoSms) types.Add("SMS");
				if(DoMsn) types.Add("MSN");
				return string.Join(", ", types.ToArray());
			}
		}

		public void Save(ConfigUser user, AccessLevelType level) {
			Owner=GetOwnerKey(user, level);
			EventProfileHandler.Store.Save(this);
		}
	}
}
