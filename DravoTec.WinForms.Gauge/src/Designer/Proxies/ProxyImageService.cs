/*
 * Implements IImageService by reflection against a target object. Drawing, placement, size-mode
 * checks and image lookup each call the public method of the same name on the target type, with
 * the interface's arguments in declared order. Void calls discard any return value, bool and int
 * results are unboxed, and GetImage returns the target's object unchanged.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;
using System.Drawing;
using System.IO;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IImageService interface
	/// </summary>
	[ProxyDescription("IImageService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyImageService : BaseProxy, IImageService
	{
		public ProxyImageService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IImageService Members

		void IImageService.DrawImage(System.Drawing.Graphics g, System.Drawing.Rectangle bounds, object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("DrawImage");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			// The Graphics reference is passed as is, so the target draws onto the caller's
			// surface, while the Rectangle struct is boxed as a copy.
			parameters = new object[]{g, bounds, obj};
			info.Invoke(this.Target, parameters);
		}

		void IImageService.SetImageLocation(System.Drawing.PointF location, object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("SetImageLocation");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			// Boxing copies the PointF, so the target receives its own copy of the location.
			parameters = new object[]{location, obj};
			info.Invoke(this.Target, parameters);
		}

		bool IImageService.IsCustomSize(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsCustomSize");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IImageService.IsStretch(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsStretch");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		object IImageService.GetImage(int imageIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("GetImage");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{imageIndex};
			object result;
			result = info.Invoke(this.Target, parameters);

			// The image comes back untyped; what an out-of-range index produces is up to the
			// target method.
			return result;
		}

		int IImageService.GetImageIndex(object image)
		{
			MethodInfo info = this.TargetType.GetMethod("GetImageIndex");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{image};
			object result;
			result = info.Invoke(this.Target, parameters);

			// The unboxing cast requires the target to return a boxed int.
			return (int)result;
		}

		void IImageService.DrawCenteredImageFromStream(System.Drawing.Graphics g, System.Drawing.SizeF clientSize, System.IO.Stream stream, bool bitmapRendering)
		{
			MethodInfo info = this.TargetType.GetMethod("DrawCenteredImageFromStream");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{g, clientSize, stream, bitmapRendering};
			// A target method whose parameter count differs from these four makes Invoke throw
			// TargetParameterCountException.
			info.Invoke(this.Target, parameters);
		}

		#endregion
	}
}
