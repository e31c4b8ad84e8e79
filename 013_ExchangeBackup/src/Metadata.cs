using System;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Serialization;

namespace ExchangeBackup
{
	/// <summary>
    /// Metadata structure 
    /// </summary>
    /// <remarks>Object is XML- and Binary-serializable</remarks>
    [Serializable()]
    public class Metadata
    {
        /// <summary>
        /// Deserializer object, for uniform code
        /// </summary>
        [XmlIgnore()]
        public static BinaryFormatter MetadataSerializer
        {
            get
            {
                lock (_lockFlag)
                {
                    if (_serializerInstance == null)
                        _serializerInstance = new BinaryFormatter();
                }
                return _serializerInstance;
            }
        }
        /// <summary>
        /// Serializer object
        /// </summary>
        /// <remarks>BinaryFormatter is not thread-safe, therefore there's only one instance as singeton</remarks>
        private static BinaryFormatter _serializerInstance;
        private static object _lockFlag = new Object();


        /// <summary>
        /// Reference to parent metadata object (or null if it has no parent or not loaded)
        /// </summary>
        private Metadata _parent;

        /// <summary>
        /// Internal variable of ContentClass property
        /// </summary>
        private string _contentClass;

        /// <summary>
        /// Internal variable of MapiClass property
        /// </summary>
        private string _mapiClass;

        /// <summary>
        /// Internal variable of DisplayName property
        /// </summary>
        private string _displayName;

        /// <summary>
        /// Internal variable of ContentType property
        /// </summary>
        private string _contentType;

        /// <summary>
        /// Internal variable of Properties collection
        /// </summary>
        private MetadataProperty[] _properties;

        /// <summary>
        /// Internal variable of Href property
        /// </summary>
        private string _href;

        /// <summary>
        /// Empty constructor for XML serializer
        /// </summary>
        public Metadata()
        {
        }

        /// <summary>
        /// Item content class
        /// </summary>
        public string ContentClass
        {
            get
            {
                return _contentClass;
            }
            set
            {
                _contentClass = value;
            }
        }

        /// <summary>
        /// Item MapiClass
        /// </summary>
        public string MapiClass
        {
            get
            {
                return _mapiClass;
            }
            set
            {
                _mapiClass = value;
            }
        }

        /// <summary>
        /// Item display name
        /// </summary>
        public string DisplayName
        {
            get
            {
                return _displayName;
            }
            set
            {
                _displayName = value;
            }
        }

        /// <summary>
        /// Item content type
        /// </summary>
        public string ContentType
        {
            get
            {
                return _contentType;
            }
            set
            {
                _contentType = value;
            }
        }

        /// <summary>
        /// Item href from its session
        /// </summary>
        public string Href
        {
            get
            {
                return _href;
            }
            set
            {
                _href = value;
            }
        }

        /// <summary>
        /// ADO property collection of the item
        /// </summary>
        public MetadataProperty[] Properties
        {
            get
            {
                return _properties;
            }
            set
            {
                _properties = value;
            }
        }

        /// <summary>
        /// Refernece to parent metadata object
        /// </summary>
        public Metadata Parent
        {
            get
            {
                return _parent;
            }
            set
            {
                _parent = value;
            }
        }

        /// <summary>
        /// Gets one property by its name from Properties collection
        /// </summary>
        /// <param name="propertyName">Name of the property</param>
        /// <returns>Property value, or null if not found</returns>
        public string GetProperty(string propertyName)
        {
            foreach (MetadataProperty prop in _properties)
            {
                if (prop.Name == propertyName)
                    return prop.Value.ToString();
            }
            return null;
        }

    }
}
