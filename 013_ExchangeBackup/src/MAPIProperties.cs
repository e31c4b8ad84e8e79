namespace Exchange2000.MAPI
{
	/// <summary>
	/// The item properties a backup reads beside an item's stream, by content class. The names are the
	/// Exchange store's (WebDAV/ExOLEDB) property names: urn:schemas:* and MAPI named properties
	/// (http://schemas.microsoft.com/mapi/id/{property set}/0x...).
	/// </summary>
	public sealed class MAPIProperties
	{
		private MAPIProperties() { }

		private const string Subject = "urn:schemas:httpmail:subject";
		private const string DateReceived = "urn:schemas:httpmail:datereceived";

		public sealed class Message
		{
			public static readonly string[] Properties =
			{
				Subject, DateReceived, "urn:schemas:httpmail:date", "urn:schemas:httpmail:fromemail",
				"urn:schemas:httpmail:to", "urn:schemas:httpmail:cc", "urn:schemas:httpmail:read",
				"urn:schemas:httpmail:importance", "urn:schemas:httpmail:hasattachment",
				"http://schemas.microsoft.com/mapi/proptag/x0e070003",	// message flags
				"http://schemas.microsoft.com/mapi/proptag/x10900003"	// follow-up flag status
			};
		}

		public sealed class Appointment
		{
			public static readonly string[] Properties =
			{
				Subject, DateReceived, "urn:schemas:calendar:dtstart", "urn:schemas:calendar:dtend",
				"urn:schemas:calendar:location", "urn:schemas:calendar:instancetype", "urn:schemas:calendar:busystatus",
				"urn:schemas:calendar:alldayevent", "urn:schemas:calendar:reminderoffset"
			};
		}

		public sealed class Contact
		{
			public static readonly string[] Properties =
			{
				Subject, "urn:schemas:contacts:fileas", "urn:schemas:contacts:givenName", "urn:schemas:contacts:sn",
				"urn:schemas:contacts:email1", "urn:schemas:contacts:telephoneNumber", "urn:schemas:contacts:mobile",
				"urn:schemas:contacts:o", "urn:schemas:contacts:title"
			};
		}

		public sealed class DistributionList
		{
			public static readonly string[] Properties =
			{
				Subject, "urn:schemas:contacts:fileas",
				"http://schemas.microsoft.com/mapi/id/{00062004-0000-0000-C000-000000000046}/0x8053"	// list name
			};
		}

		public sealed class Task
		{
			private const string Set = "http://schemas.microsoft.com/mapi/id/{00062003-0000-0000-C000-000000000046}/";
			public static readonly string[] Properties =
			{
				Subject, DateReceived, Set + "0x8101", Set + "0x8102", Set + "0x8104", Set + "0x8105", Set + "0x810F", Set + "0x811C"
			};
		}

		public sealed class Note
		{
			private const string Set = "http://schemas.microsoft.com/mapi/id/{0006200E-0000-0000-C000-000000000046}/";
			public static readonly string[] Properties =
			{
				Subject, DateReceived, Set + "0x8B00", Set + "0x8B02", Set + "0x8B03", Set + "0x8B04", Set + "0x8B05"
			};
		}

		public sealed class Journal
		{
			private const string Set = "http://schemas.microsoft.com/mapi/id/{0006200A-0000-0000-C000-000000000046}/";
			public static readonly string[] Properties =
			{
				Subject, DateReceived, Set + "0x8700", Set + "0x8706", Set + "0x8707", Set + "0x8708", Set + "0x8712"
			};
		}

		/// <summary>
		/// The properties to read for items of a content class, or null when only the item's href and
		/// message class are wanted (minMessage) or the content class has no list of its own.
		/// </summary>
		public static string[] GetPropertiesByContentClass(string contentClass, bool minMessage)
		{
			if (minMessage)
				return null;
			switch (contentClass)
			{
				case "urn:content-classes:message":
				case "urn:content-classes:mailmessage":
					return Message.Properties;
				case "urn:content-classes:appointment":
				case "urn:content-classes:calendarmessage":
					return Appointment.Properties;
				case "urn:content-classes:person":
					return Contact.Properties;
				case "urn:content-classes:group":
					return DistributionList.Properties;
				case "urn:content-classes:task":
					return Task.Properties;
				case "urn:content-classes:note":
					return Note.Properties;
				case "urn:content-classes:activity":
					return Journal.Properties;
				default:
					return null;
			}
		}
	}
}
