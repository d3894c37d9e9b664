/*
 * Routes IGaugeStripService calls to same-named public methods on a target object through
 * reflection, so designer code can count, add, fetch, locate and resize strips addressed by a
 * scale index and a strip index. Each call packs its arguments in declared order, invokes, and
 * unboxes the result to int, float or bool. GetStripIndex instead reads its two results back from
 * the argument array. Checking that an index is valid is left entirely to the target method.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IGaugeStripService interface
	/// </summary>
	[ProxyDescription("IGaugeStripService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyGaugeStripService : BaseProxy, IGaugeStripService
	{
		public ProxyGaugeStripService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeStripService Members

		int IGaugeStripService.GetStripCount(int scaleIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("GetStripCount");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{scaleIndex};
			object result;
			result = info.Invoke(this.Target, parameters);

			// Unboxing needs a boxed int exactly; a target returning long, or null, makes this
			// throw.
			return (int)result;
		}

		int IGaugeStripService.AddNewStrip(int scaleIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("AddNewStrip");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{scaleIndex};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (int)result;
		}

		object IGaugeStripService.GetStrip(int scaleIndex, int stripIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("GetStrip");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{scaleIndex, stripIndex};
			object result;
			result = info.Invoke(this.Target, parameters);

			// The strip comes back as an untyped object, null included, which the caller can pass
			// back into GetStripIndex or the Is...Strip checks.
			return result;
		}

		/// <summary>
		///	Returns the Strip index and ScaleIndex of a given strip object.
		/// </summary>
		void IGaugeStripService.GetStripIndex(object strip, out int scaleIndex, out int stripIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("GetStripIndex");
			if (info == null)
				throw new Exception("Binding");
			// Both out parameters must be assigned before they are read into the array. -1 is the
			// value they keep if the target declares them by value, since nothing is then written
			// back.
			scaleIndex = -1;
			stripIndex = -1;
			object[] parameters;
			parameters = new object[]{strip, scaleIndex, stripIndex};
			// For by-reference parameters, Invoke copies the values the target set into
			// parameters[1] and parameters[2], so the results are read from the array and not from
			// the locals.
			info.Invoke(this.Target, parameters);
			// Each slot is unboxed to int, so the target must store ints there.
			scaleIndex = (int)parameters[1];
			stripIndex = (int)parameters[2];
		}

		float IGaugeStripService.GetStripThickness(int scaleIndex, int stripIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("GetStripThickness");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{scaleIndex, stripIndex};
			object result;
			result = info.Invoke(this.Target, parameters);

			// Unboxing needs a boxed float; a target returning a double would throw here even
			// though the value is numeric.
			return (float)result;
		}

		void IGaugeStripService.SetStripThickness(float thickness, int scaleIndex, int stripIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("SetStripThickness");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			// Thickness comes first and the indices after, as in the interface; the target method
			// must declare the same order, because only its name was used to select it.
			parameters = new object[]{thickness, scaleIndex, stripIndex};
			info.Invoke(this.Target, parameters);
		}

		float IGaugeStripService.GetStripRadius(int scaleIndex, int stripIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("GetStripRadius");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{scaleIndex, stripIndex};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (float)result;
		}

		void IGaugeStripService.SetStripRadius(float radius, int scaleIndex, int stripIndex)
		{
			MethodInfo info = this.TargetType.GetMethod("SetStripRadius");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{radius, scaleIndex, stripIndex};
			info.Invoke(this.Target, parameters);
		}

		bool IGaugeStripService.IsGradientStrip(object strip)
		{
			MethodInfo info = this.TargetType.GetMethod("IsGradientStrip");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{strip};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IGaugeStripService.IsSolidStrip(object strip)
		{
			MethodInfo info = this.TargetType.GetMethod("IsSolidStrip");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{strip};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IGaugeStripService.IsPatternStrip(object strip)
		{
			MethodInfo info = this.TargetType.GetMethod("IsPatternStrip");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{strip};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		#endregion	
	}
}
