using System;
using System.Runtime.Serialization;

namespace ID3Sync.IO
{
	/// <summary>
	/// Thrown by ID3v2
	/// </summary>
	[Serializable]
	public class ID3v2Exception : Exception
	{
		/// <summary>
		/// The class constructor
		/// </summary>
		/// <param name="message">The descriptive message for the error</param>
		public ID3v2Exception(string message) : base(message){}
		/// <summary>
		/// The parameterless and inner-exception constructors follow the usual Exception pattern,
		/// so callers can wrap a lower-level error and keep it as InnerException.
		/// </summary>
		public ID3v2Exception() : base() {}
		public ID3v2Exception(string message, Exception e) : base (message, e) {}

		/// <summary>
		/// Needed for [Serializable]: the runtime calls this when the exception is deserialized,
		/// and derived types chain to it.
		/// </summary>
		protected ID3v2Exception(SerializationInfo info, StreamingContext context) : base(info, context) {}
	}

	/// <summary>
	/// Thrown by ID3v2
	/// </summary>
	[Serializable]
	public class ID3v2PaddingException : ID3v2Exception
	{
		/// <summary>
		/// The class constructor
		/// </summary>
		/// <param name="message">The descriptive message for the error</param>
		public ID3v2PaddingException(string message) : base(message){}
		/// <summary>
		/// Derives from ID3v2Exception, so a catch for the base type also catches this one.
		/// </summary>
		public ID3v2PaddingException() : base() {}
		public ID3v2PaddingException(string message, Exception e) : base (message, e) {}

		protected ID3v2PaddingException(SerializationInfo info, StreamingContext context) : base(info, context) {}
	}

		/// <summary>
	/// Thrown by ID3v2
	/// </summary>
	[Serializable]
	public class ID3v2NoFrameException : ID3v2Exception
	{
		/// <summary>
		/// The class constructor
		/// </summary>
		/// <param name="message">The descriptive message for the error</param>
		public ID3v2NoFrameException(string message) : base(message){}
		public ID3v2NoFrameException() : base() {}
		public ID3v2NoFrameException(string message, Exception e) : base (message, e) {}

		/// <summary>
		/// Each subclass repeats the protected serialization constructor, because constructors are
		/// not inherited.
		/// </summary>
		protected ID3v2NoFrameException(SerializationInfo info, StreamingContext context) : base(info, context) {}
	}

		/// <summary>
		/// Thrown by ID3v2
		/// </summary>
		[Serializable]
		public class ID3v2ConvertException : ID3v2Exception
		{
			/// <summary>
			/// The class constructor
			/// </summary>
			/// <param name="message">The descriptive message for the error</param>
			public ID3v2ConvertException(string message) : base(message){}
			public ID3v2ConvertException() : base() {}
			public ID3v2ConvertException(string message, Exception e) : base (message, e) {}

			/// <summary>
			/// Without this constructor, deserializing this type would fail even though the base
			/// type has one.
			/// </summary>
			protected ID3v2ConvertException(SerializationInfo info, StreamingContext context) : base(info, context) {}
		}

}
