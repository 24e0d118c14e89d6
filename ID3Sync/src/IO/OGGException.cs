using System;
using System.Runtime.Serialization;

namespace ID3Sync.IO
{

	/// <summary>
	/// Thrown when encountering problems reading or writing ogg data
	/// </summary>
	[Serializable]
	public class OGGException : Exception
	{
		/// <summary>
		/// The class constructor
		/// </summary>
		/// <param name="message">The descriptive message for the error</param>
		public OGGException(string message) : base(message){}
		/// <summary>
		/// Follows the usual Exception constructors so that an I/O error can be wrapped as the
		/// inner exception.
		/// </summary>
		public OGGException() : base() {}
		public OGGException(string message, Exception e) : base (message, e) {}

		/// <summary>
		/// Required for deserializing this [Serializable] type.
		/// </summary>
		protected OGGException(SerializationInfo info, StreamingContext context) : base(info, context) {}
	}
}
