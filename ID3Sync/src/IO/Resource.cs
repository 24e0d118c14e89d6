using System.Resources;

namespace ID3Sync.IO
{
	/// <summary>
	/// Simple singleton wrapper to resource manager
	/// </summary>
	public sealed class Resource
	{
		/// <summary>
		/// Get a string from the resources
		/// </summary>
		/// <param name="key">The name of the string</param>
		/// <returns>The string with the specified key, <tt>null</tt> if the key does not exist</returns>
		public static string GetString(string key) 
		{
			// Created on first use. The base name must match the embedded Messages resource, or
			// GetString throws MissingManifestResourceException.
			if (rm == null) rm = new ResourceManager("ID3Sync.Messages", typeof(Resource).Assembly);
			return rm.GetString(key);
		}

		/// <summary>
		/// Get an object from the resources
		/// </summary>
		/// <param name="key">The name of the object</param>
		/// <returns>The object with the specified name, <tt>null</tt> if the key does not exist</returns>
		public static object GetObject(string key)
		{
			if (rm == null) rm = new ResourceManager("ID3Sync.Messages", typeof(Resource).Assembly);
			return rm.GetObject(key);
		}

		/// <summary>
		/// The private constructor prevents instances; only the static members are used.
		/// </summary>
		private Resource() {}
		private static ResourceManager rm;
	}
}
