using System;
using System.Reflection;
using System.Collections;

namespace DravoTec.WinForms.Gauge.Primitives
{
    /// <summary>
    /// This class gives access to static information about styles: built-in style, creation, etc.
    /// </summary>
	public class StyleUtils
	{
		private static void ValidateStyleType(Type styleType)
		{
			if (styleType == null)
			{
				throw new ArgumentNullException("styleType");
			}
            // Only types implementing IStyle are accepted, so the casts to IStyle later on stay
            // valid.
            if (!typeof(IStyle).IsAssignableFrom(styleType))
            {
                throw new ArgumentException(string.Format("\"{0}\" is not a type of style.", styleType), "styleType");
            }
		}

        internal static PropertyInfo[] GetProperties(Type styleType)
		{
			// Built-in styles are taken to be the public static properties of the style type.
			return styleType.GetProperties(BindingFlags.Public | BindingFlags.Static);
		}

		internal static ArrayList GetBuiltInStylesInArray(Type styleType)
		{
			ArrayList builtInStyles = new ArrayList();
			foreach (PropertyInfo prop in GetProperties(styleType))
			{
				// Each static property is read, and every public static property is included,
				// whatever its type.
				builtInStyles.Add(prop.GetValue(null, new object[0]));
			}
			return builtInStyles;
		}

		/// <summary>
		/// Gets the built-in styles exposed by the specified style type.
		/// </summary>
		/// <param name="styleType">The type of style</param>
		/// <returns>The built-in styles.</returns>
		public static IStyle[] GetBuiltInStyles(Type styleType)
		{
			ValidateStyleType(styleType);
			// The ToArray cast throws if a static property returns something that is not an
			// IStyle.
			return (IStyle[])GetBuiltInStylesInArray(styleType).ToArray(typeof(IStyle));
		}

		/// <summary>
		/// Creates a new style of the specified type.
		/// </summary>
		/// <param name="styleType">The type of style</param>
		/// <param name="styleName">The name of the new style</param>
		/// <returns>The new style.</returns>
		public static IStyle CreateStyle(Type styleType, string styleName)
		{
			ValidateStyleType(styleType);
			ConstructorInfo ci;
			IStyle newStyle;
			try
			{
				// The style type needs a public constructor taking a single string name; if none
				// exists ci is null and Invoke throws NullReferenceException, which this catch
				// does not handle.
				ci = styleType.GetConstructor(new Type[] { typeof(string) });
				newStyle = (IStyle)ci.Invoke(new object[] { styleName });
			}
			catch (TargetInvocationException e)
			{
				// Rethrows the constructor's own exception, so callers never see the reflection
				// wrapper.
				throw e.InnerException;
			}
			return newStyle;
		}
	}
}
