namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element that supports tags
	/// </summary>
	public interface IHasTag {
        /// <summary>Gets or sets the tag of the current element
        /// </summary>
		object Tag {
			// Holds user data attached to the element.
			get;
			set;
		}
	}
}
