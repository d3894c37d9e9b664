using System;

namespace DravoTec.WinForms.Gauge.Internal
{
	/// <summary>
	/// This class handles the serialized content.
	/// </summary>
	[Serializable]
	public class SerializedContent : ICloneable
	{
		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		/// <param name="resource">The serialized resource.</param>
		public SerializedContent(byte[] resource)
		{
			Resource = resource;
		}

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public SerializedContent() : this(null)
		{
		}

		/// <summary>
		/// Clones the instance.
		/// </summary>
		/// <returns>A copy of the instance.</returns>
		public object Clone()
		{
			// The byte array is copied, so changing the clone's bytes does not affect the
			// original; a null stays null.
			return new SerializedContent(Resource == null ? null : (byte[])Resource.Clone());
		}

		/// <summary>
		/// Gets or sets the resource.
		/// </summary>
		public byte[] Resource;
	}
}
