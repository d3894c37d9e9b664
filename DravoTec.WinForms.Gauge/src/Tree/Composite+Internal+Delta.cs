using DravoTec.WinForms.Gauge.Customization;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree {
	/// <summary>
	/// Identifies a delegate by post update events, i.e. when the update they
	/// are linked to is performed (but may not be completed by child updates yet)
	/// </summary>
	internal delegate void PostUpdateEventHandler(object sender, PostUpdateEventArgs e);

	/// <summary>
	/// Identifies a delegate by update events
	/// </summary>
	internal delegate void UpdateEventHandler(object sender, UpdateEventArgs e);

	/// <summary>
	/// Describes how antialiasing applies to a graphical tree leaf
	/// </summary>
	internal enum TreeLeafAntialiasingType {
		/// <summary>
		/// The graphical tree leaf uses current antialiasing option
		/// for rendering
		/// </summary>
		UseCurrentAntialiasingOption = 0x0,

		/// <summary>
		/// The leaf does not use antialiasing
		/// </summary>
		NoAntialiasing = 0x1,

		/// <summary>
		/// The leaf uses antialiasing
		/// </summary>
		Antialiasing = 0x2,
	}
}
