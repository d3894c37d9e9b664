using System;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree.Processing {
	/// <summary>
	/// Represents a processing context that is used for the tree processing and maintains the most
	/// detailed context information possible
	/// </summary>
    internal interface IProcessingContext : IDisposable {

		/// <summary>Gets the transformation matrix</summary>
		System.Drawing.Drawing2D.Matrix Transform { get;}

		/// <summary>Queries if the transform is defined</summary>
		bool IsTransformDefined { get;}

		/// <summary>Multiplies the current transformation matrix with other values depending on the items that are being rendered in the current context</summary>
		void ReadjustCurrentTransform();

		/// <summary>Gets the current clipping region</summary>
		System.Drawing.Region ClippingRegion { get;}

		/// <summary>Queries if the clipping region is defined</summary>
		bool IsClippingRegionDefined { get;}

		/// <summary>Defines the clipping region</summary>
		void DefineClippingRegion(System.Drawing.Region region);

		/// <summary>Gets the current node that is being rendered</summary>
		GraphicalTreeItem Item { get;}
    }
}
