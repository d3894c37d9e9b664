/*
 * Lets the designer show and type an animation duration as seconds with an "s" suffix, such as
 * "1.5s", and write it into generated code as a five-argument TimeSpan constructor call. Text is
 * read into seconds, and CreateTimeSpan turns those seconds into whole milliseconds. Text that
 * neither parse path can read goes to the base TimeSpanConverter.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Reflection;
using System.ComponentModel.Design.Serialization;

namespace DravoTec.WinForms.Gauge.Designer
{
	/// <summary>
	/// Summary description for AnimationTimeSpanTypeConverter.
	/// </summary>
	internal class AnimationTimeSpanTypeConverter : TimeSpanConverter
	{
		/// <summary>
		/// Truncates to whole milliseconds: 1.2345 seconds becomes (int)1234.5 = 1234 ms.
		/// </summary>
		static TimeSpan CreateTimeSpan(double seconds)
		{
			int numMs = (int)(seconds * 1000);

			return new TimeSpan(0, 0, 0, 0, numMs);
		}

		#region Convert From
		
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
			{
				return true;
			}
			
			return base.CanConvertFrom(context, sourceType);
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			if ( value is string )
			{
				// The match is not anchored, so the group takes everything before the first "s": "
				// 2.25s " yields "2.25" and then 2250 ms.
				Regex regex = new Regex(@"\s*([^s]*)s\s*", RegexOptions.IgnoreCase | RegexOptions.Singleline);

				Match match = regex.Match((string)value);

				if ( match.Success )
				{
					try
					{
						// Parsing uses the invariant culture, matching the period that ConvertTo writes.
						double seconds = double.Parse(match.Groups[1].Value, CultureInfo.InvariantCulture);
						
						return CreateTimeSpan(seconds);
					}
					catch
					{
					}
				}
				else
				{
					// Text with no "s" at all is read as plain seconds in the current culture; a
					// failed parse is swallowed so the base converter gets a try.
					try
					{
						double seconds = double.Parse((string)value);

						return CreateTimeSpan(seconds);
					}
					catch
					{
					}
				}
			}

			return base.ConvertFrom(context, culture, value);
		}

		#endregion

		#region Convert To

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
		{
			if (destType == typeof(string) || destType == typeof(InstanceDescriptor))
			{
				return true;
			}

			return base.CanConvertTo(context, destType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
		{
			TimeSpan ts = (TimeSpan) value;

			if (destType == typeof(string))
			{
				// Whole seconds come first, and milliseconds follow padded to three digits only
				// when they are non-zero: 1500 ms gives "1.500s", 2000 ms gives "2s".
				return String.Format("{0}{1}s", Math.Floor(ts.TotalSeconds), ts.Milliseconds == 0 ? "" : "." + ts.Milliseconds.ToString("000"));
			}

			if ( destType == typeof(InstanceDescriptor) )
			{
				System.Type type = ts.GetType();

				// Picks TimeSpan(days, hours, minutes, seconds, milliseconds), so generated code
				// rebuilds the value component by component.
				ConstructorInfo constructor = type.GetConstructor(new Type[] { typeof(int), typeof(int), typeof(int), typeof(int), typeof(int) } );

				object[] parameters = new object[] {ts.Days, ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds};

				return new InstanceDescriptor(constructor, parameters);
			}

			return base.ConvertTo(context, culture, value, destType);
		}
		#endregion
	}
}
