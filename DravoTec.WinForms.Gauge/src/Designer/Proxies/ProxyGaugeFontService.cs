/*
 * Serves IGaugeFontService by reflection on a target object. The default size, style and family
 * getters read same-named properties, and the create and get methods invoke same-named public
 * methods with their arguments in declared order. Sizes travel as object in both directions, so
 * the proxy never fixes their numeric type; only FontStyle and FontFamily results are cast.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IGaugeFontService interface
	/// </summary>
	[ProxyDescription("IGaugeFontService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyGaugeFontService : BaseProxy, IGaugeFontService
	{
		public ProxyGaugeFontService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeFontService Members

		object IGaugeFontService.DefaultFontSize
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("DefaultFontSize");

				// The boxed value is returned as it is, so the caller must unbox it to whatever
				// type the target stored.
				return info.GetValue(this.Target, new object[]{});
			}
		}

		FontStyle IGaugeFontService.DefaultFontStyle
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("DefaultFontStyle");

				return (FontStyle)info.GetValue(this.Target, new object[]{});
			}
		}

		object IGaugeFontService.DefaultFixedFontSize
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("DefaultFixedFontSize");

				return info.GetValue(this.Target, new object[]{});
			}
		}

		FontFamily IGaugeFontService.DefaultFontFamily
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("DefaultFontFamily");

				return (FontFamily)info.GetValue(this.Target, new object[]{});
			}
		}

		object IGaugeFontService.CreateFont(string fontFamily, object fontSize, object fixedFontSize, FontStyle style)
		{
			MethodInfo info = this.TargetType.GetMethod("CreateFont");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			// fontSize and fixedFontSize are passed untyped, so the target's parameter types
			// decide whether they are accepted; Invoke throws ArgumentException when an argument
			// cannot be converted to its parameter type.
			parameters = new object[]{fontFamily, fontSize, fixedFontSize, style};
			object result;
			result = info.Invoke(this.Target, parameters);

			return result;
		}

		object IGaugeFontService.CreateFixedSizeFont(string fontFamily, float fixedSize, FontStyle style)
		{
			MethodInfo info = this.TargetType.GetMethod("CreateFixedSizeFont");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{fontFamily, fixedSize, style};
			object result;
			result = info.Invoke(this.Target, parameters);

			return result;
		}

		FontFamily IGaugeFontService.GetFamily(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("GetFamily");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			// A reference cast: null passes through, while another type throws
			// InvalidCastException.
			return (FontFamily)result;
		}

		object IGaugeFontService.GetSize(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("GetSize");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return result;
		}

		FontStyle IGaugeFontService.GetStyle(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("GetStyle");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			// FontStyle is a value type, so a null result throws when unboxed here.
			return (FontStyle)result;
		}

		#endregion
	}
}
