using System;
using System.Runtime.Serialization;
using Microsoft.ApplicationBlocks.ExceptionManagement;

namespace ExchangeBackup
{

	#region AccessDeniedException
	/// <summary>
	/// Exception which indicate user not has enough right to do some operation
	/// </summary>
	/// <remarks>
	/// Corresponding HTTP status code: 403 - FORBIDDEN
	/// </remarks>
	[Serializable]
	public class AccessDeniedException : BaseApplicationException
	{
		public AccessDeniedException()
		{
		}

		/// <summary>
		/// Construct an AccessDeniedException with the specified message
		/// </summary>
		/// <param name="message">The message</param>
		public AccessDeniedException(string message) : base(message)
		{
		}

		/// <summary>
		/// Construct an AccessDeniedException with the specified message and inner exception
		/// </summary>
		/// <param name="message">The message</param>
		/// <param name="inner">The inner exception</param>
		public AccessDeniedException(string message, Exception inner) : base(message, inner)
		{
		}

		/// <summary>
		/// Construct an AccessDeniedException with the serialization info and streaming context.
		/// </summary>
		/// <param name="info">Serialization Info used for serialization</param>
		/// <param name="context">Streaming context used for serialization</param>
		/// <remarks>
		/// This constructor has been marked as protected even in an unsealed class, since it adheres to the standard structure
		/// for an Exception with custom serialization. Even if the class is extended with an additional custom field, the 
		/// deserialization constructor should have protected access to allow further inheritance in the future.
		/// </remarks>
		protected AccessDeniedException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
	#endregion

	#region LogonException
	/// <summary>
	/// Exception which indicated logon failed
	/// </summary>
	/// <remarks>
	/// Corresponding HTTP status code: 401 - Unauthorized
	/// </remarks>
	[Serializable]
	public class LogonException : BaseApplicationException
	{
		public LogonException()
		{
		}

		/// <summary>
		/// Construct an LogonException with the specified message
		/// </summary>
		/// <param name="message">The message</param>
		public LogonException(string message) : base(message)
		{
		}

		/// <summary>
		/// Construct an LogonException with the specified message and inner exception
		/// </summary>
		/// <param name="message">The message</param>
		/// <param name="inner">The inner exception</param>
		public LogonException(string message, Exception inner) : base(message, inner)
		{
		}


		/// <summary>
		/// Construct an LogonException with the serialization info and streaming context.
		/// </summary>
		/// <param name="info">Serialization Info used for serialization</param>
		/// <param name="context">Streaming context used for serialization</param>
		/// <remarks>
		/// This constructor has been marked as protected even in an unsealed class, since it adheres to the standard structure
		/// for an Exception with custom serialization. Even if the class is extended with an additional custom field, the 
		/// deserialization constructor should have protected access to allow further inheritance in the future.
		/// </remarks>
		protected LogonException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}

	#endregion

	#region DirectoryOpenException
	/// <summary>
	/// An exception which was thrown when open an directory failed
	/// </summary>
	public class DirectoryOpenException : BaseApplicationException
	{
		private string _directoryPath = "";
		private Session _session;
		public DirectoryOpenException()
		{
		}
		/// <summary>
		/// Construct an DirectoryOpenException with the specified message and path to the directory
		/// </summary>
		/// <param name="message">The message</param>
		/// <param name="directoryPath">The path to the directory which open failed</param>
		public DirectoryOpenException(string message, string directoryPath) : base(message)
		{
			_directoryPath = directoryPath;
		}
		/// <summary>
		/// Construct an DirectoryOpenException with the specified message and path to the directory and
		/// inner exception.
		/// </summary>
		/// <param name="message">The message</param>
		/// <param name="directoryPath">The path to the directory which open failed</param>
		/// <param name="inner">The inner exception</param>
		public DirectoryOpenException(string message, string directoryPath, Exception inner) : base(message, inner)
		{
			_directoryPath = directoryPath;
		}
		/// <summary>
		/// Construct an DirectoryOpenException with the serialization info and streaming context.
		/// </summary>
		/// <param name="info">Serialization Info used for serialization</param>
		/// <param name="context">Streaming context used for serialization</param>
		/// <remarks>
		/// This constructor has been marked as protected even in an unsealed class, since it adheres to the standard structure
		/// for an Exception with custom serialization. Even if the class is extended with an additional custom field, the 
		/// deserialization constructor should have protected access to allow further inheritance in the future.
		/// </remarks>
		protected DirectoryOpenException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}

		/// <summary>
		/// Gets the path of directory which cannot be open
		/// </summary>
		public string DirectoryPath
		{
			get
			{
				return _directoryPath;
			}
		}
		/// <summary>
		/// Gets the session
		/// </summary>
		public Session Session
		{
			get
			{
				return _session;
			}
		}
	}
	#endregion
	#region DirectoryNotOpenException
	/// <summary>
	/// Exception which was thrown when accessing metadata of IDirectory object and the IDirectory object was not open
	/// </summary>
	public class DirectoryNotOpenException : BaseApplicationException
	{
		private string _directoryPath = "";

		public DirectoryNotOpenException()
		{
		}
		/// <summary>
		/// Construct an DirectoryNotOpenException with the specified message and path to the directory
		/// </summary>
		/// <param name="message">The message</param>
		/// <param name="directoryPath">The directory path</param>
		public DirectoryNotOpenException(string message, string directoryPath) : base(message)
		{
			_directoryPath = directoryPath;
		}
		/// <summary>
		/// Construct an DirectoryNotOpenException with the specified message and path to the directory, and inner exception
		/// </summary>
		/// <param name="message">The message</param>
		/// <param name="directoryPath">The directory path</param>
		/// <param name="inner">The inner exception</param>
		public DirectoryNotOpenException(string message, string directoryPath, Exception inner) : base(message, inner)
		{
			_directoryPath = directoryPath;
		}
		/// <summary>
		/// Construct an DirectoryNotOpenException with the serialization info and streaming context.
		/// </summary>
		/// <param name="info">Serialization Info used for serialization</param>
		/// <param name="context">Streaming context used for serialization</param>
		/// <remarks>
		/// This constructor has been marked as protected even in an unsealed class, since it adheres to the standard structure
		/// for an Exception with custom serialization. Even if the class is extended with an additional custom field, the 
		/// deserialization constructor should have protected access to allow further inheritance in the future.
		/// </remarks>
		protected DirectoryNotOpenException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}

		/// <summary>
		/// Gets the path of the directory which is not open.
		/// </summary>
		public string DirectoryPath
		{
			get
			{
				return _directoryPath;
			}
		}
	}
	#endregion
}
