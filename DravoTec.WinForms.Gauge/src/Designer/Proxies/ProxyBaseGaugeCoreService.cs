/*
 * Exposes a gauge core object through the IBaseGaugeCoreService interface without a compile-time
 * reference to its type. Each member looks up a public member of the same name on TargetType by
 * reflection and runs it against Target; the constructor hands both to the base class. Property
 * getters read the named property with an empty index array and cast the result to the interface's
 * type. Methods pack their arguments into an object array in declared order, invoke, and cast what
 * comes back. Nothing is cached, so every call repeats the name lookup, and any type mismatch
 * shows up only at run time.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IBaseGaugeCoreService interface
	/// </summary>
	[ProxyDescription("IBaseGaugeCoreService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyBaseGaugeCoreService : BaseProxy, IBaseGaugeCoreService
	{
		/// <summary>
		/// Target is the object whose members are called and targetType is the type searched for
		/// them; both go to BaseProxy unchanged, and nothing here checks that target is an instance
		/// of targetType.
		/// </summary>
		public ProxyBaseGaugeCoreService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IBaseGaugeCoreService Members

		/// <summary>
		/// Members are explicit interface implementations, so they can be reached only through an
		/// IBaseGaugeCoreService reference, not through the proxy's own type.
		/// </summary>
		Color IBaseGaugeCoreService.BackColor
		{
			get
			{
				// The property is bound by its name string, so renaming it on the target type
				// breaks this getter at run time rather than at compile time.
				PropertyInfo info = this.GetPropertyInfo("BackColor");

				// GetValue returns a boxed Color, and unboxing needs exactly that type: a null or
				// a value of another type throws instead of being converted.
				return (Color)info.GetValue(this.Target, new object[]{});
			}
		}

		Color IBaseGaugeCoreService.InsideBorderColor
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("InsideBorderColor");

				return (Color)info.GetValue(this.Target, new object[]{});
			}
		}

		Color IBaseGaugeCoreService.AlternateInsideBorderColor
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("AlternateInsideBorderColor");

				return (Color)info.GetValue(this.Target, new object[]{});
			}
		}

		bool IBaseGaugeCoreService.IsBorderVisible
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("IsBorderVisible");

				return (bool)info.GetValue(this.Target, new object[]{});
			}
		}

		PointF IBaseGaugeCoreService.DefaultAnnotationLocation
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("DefaultAnnotationLocation");

				return (PointF)info.GetValue(this.Target, new object[]{});
			}
		}

		Size IBaseGaugeCoreService.Size
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("Size");

				return (Size)info.GetValue(this.Target, new object[]{});
			}
		}

		bool IBaseGaugeCoreService.AcceptNeedle
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("AcceptNeedle");

				return (bool)info.GetValue(this.Target, new object[]{});
			}
		}

		string IBaseGaugeCoreService.BaseGaugeRootNamespace
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("BaseGaugeRootNamespace");

				// This is a reference cast, so a null from the target passes through as null,
				// unlike the Color, PointF, Size and bool getters.
				return (string)info.GetValue(this.Target, new object[]{});
			}
		}

		IComponent IBaseGaugeCoreService.Component
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("Component");

				return (IComponent)info.GetValue(this.Target, new object[]{});
			}
		}

		IComponent IBaseGaugeCoreService.RootComponent
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("RootComponent");

				return (IComponent)info.GetValue(this.Target, new object[]{});
			}
		}

		CultureInfo IBaseGaugeCoreService.Culture
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("Culture");

				return (CultureInfo)info.GetValue(this.Target, new object[]{});
			}
		}

		bool IBaseGaugeCoreService.IsWinForms
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("IsWinForms");

				return (bool)info.GetValue(this.Target, new object[]{});
			}
		}

		bool IBaseGaugeCoreService.IsWebForms
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("IsWebForms");

				return (bool)info.GetValue(this.Target, new object[]{});
			}
		}

		bool IBaseGaugeCoreService.IsDesignTime
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("IsDesignTime");

				return (bool)info.GetValue(this.Target, new object[]{});
			}
		}

		bool IBaseGaugeCoreService.IsReportingServices
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("IsReportingServices");

				return (bool)info.GetValue(this.Target, new object[]{});
			}
		}

		void IBaseGaugeCoreService.ExportToPng(Stream stream, Size size)
		{
			// GetMethod with only a name searches public static and instance methods. It returns
			// null when none exists, which becomes an Exception with message "Binding". It throws
			// AmbiguousMatchException when the target has several overloads of that name.
			MethodInfo info = this.TargetType.GetMethod("ExportToPng");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			// Only the name picked the method, so this order must match the target's parameters; a
			// count mismatch makes Invoke throw TargetParameterCountException.
			parameters = new object[]{stream, size};
			// Exceptions raised inside the target method arrive wrapped in
			// TargetInvocationException, and any return value is discarded.
			info.Invoke(this.Target, parameters);
		}

		bool IBaseGaugeCoreService.HasPosition(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("HasPosition");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			// A null result, as from a target method declared void, throws when unboxed to bool.
			return (bool)result;
		}

		bool IBaseGaugeCoreService.HasCustomPosition(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("HasCustomPosition");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IBaseGaugeCoreService.IsChildOfInnerGauge(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsChildOfInnerGauge");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IBaseGaugeCoreService.IsTypeBaseGauge(Type type)
		{
			MethodInfo info = this.TargetType.GetMethod("IsTypeBaseGauge");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{type};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IBaseGaugeCoreService.IsBaseColorable(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsBaseColorable");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IBaseGaugeCoreService.IsBorder(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsBorder");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		void IBaseGaugeCoreService.ExportTemplate(object obj, Stream stream)
		{
			MethodInfo info = this.TargetType.GetMethod("ExportTemplate");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj, stream};
			info.Invoke(this.Target, parameters);
		}

		void IBaseGaugeCoreService.ImportTemplate(object obj, Stream stream)
		{
			MethodInfo info = this.TargetType.GetMethod("ImportTemplate");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj, stream};
			info.Invoke(this.Target, parameters);
		}

		string IBaseGaugeCoreService.EvaluateMacros(string text, object contextObject)
		{
			MethodInfo info = this.TargetType.GetMethod("EvaluateMacros");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{text, contextObject};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (string)result;
		}

		object IBaseGaugeCoreService.CreateInnerGauge(Type innerGaugeType)
		{
			MethodInfo info = this.TargetType.GetMethod("CreateInnerGauge");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{innerGaugeType};
			object result;
			result = info.Invoke(this.Target, parameters);

			// The created object is returned untyped and unchecked, null included.
			return result;
		}

		void IBaseGaugeCoreService.CopySpacer(string spacerLocation)
		{
			MethodInfo info = this.TargetType.GetMethod("CopySpacer");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{spacerLocation};
			info.Invoke(this.Target, parameters);
		}

		void IBaseGaugeCoreService.AddDataBinding(object element, string propertyName, object dataSource, string dataMember)
		{
			MethodInfo info = this.TargetType.GetMethod("AddDataBinding");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{element, propertyName, dataSource, dataMember};
			info.Invoke(this.Target, parameters);
		}

		void IBaseGaugeCoreService.GetDataBinding(object element, string propertyName, out object dataSource, out string dataMember)
		{
			MethodInfo info = this.TargetType.GetMethod("GetDataBinding");
			if (info == null)
				throw new Exception("Binding");
			// Out parameters must be assigned before they are read into the array below; -1 and
			// the empty string are only placeholders.
			dataSource = -1;
			dataMember = String.Empty;
			object[] parameters;
			parameters = new object[]{element, propertyName, dataSource, dataMember};
			// For by-reference parameters, Invoke writes the values the target set back into the
			// parameters array. That is why the results are read from slots 2 and 3 afterwards and
			// not from the locals.
			info.Invoke(this.Target, parameters);
			dataSource = parameters[2];
			// If the target declares these parameters by value, nothing is written back and the
			// caller receives the -1 and empty-string placeholders.
			dataMember = (string)parameters[3];
		}

		string IBaseGaugeCoreService.GetDataBindingExpression(object element, string propertyName)
		{
			MethodInfo info = this.TargetType.GetMethod("GetDataBindingExpression");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{element, propertyName};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (string)result;
		}
		

		void IBaseGaugeCoreService.AddBindingExpression(object element, string propertyName, string expression)
		{
			MethodInfo info = this.TargetType.GetMethod("AddBindingExpression");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{element, propertyName, expression};
			info.Invoke(this.Target, parameters);
		}

		#endregion	
	}
}
