using System;

namespace ExchangeBackup
{
	/// <summary>
	/// OLE Db property as used in Metadata structure
	/// </summary>
	[Serializable()]
	public class MetadataProperty
	{
		public string Name;
		public object Value;

		public MetadataProperty()
		{
		}

		public MetadataProperty(string propertyName, object propertyValue)
		{
			Name = propertyName;
			Value = propertyValue;
		}
	}
}
