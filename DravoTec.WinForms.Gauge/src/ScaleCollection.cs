namespace DravoTec.WinForms.Gauge
{
	using SysaVo.WinForms.Internal;
	using Primitives;

	/// <summary>
	/// This is the base colection for Scales.
	/// </summary>
	public abstract class ScaleCollection
		: BaseGaugeElementCollection
	{
		#region Constructors
		internal ScaleCollection(Gauge gauge) : base (gauge)
		{
		}
		#endregion

		#region Public properties
		/// <summary>
		/// Adds the array of Scales at the end of the collection. 
		/// </summary>
		/// <param name="scales">The array of Scales.</param>
		protected void AddRange(Scale[] scales)
		{
			foreach(Scale scale in scales)
			{
				Add(scale);
			}
		}
		#endregion

		#region Internal properties
		/// <summary>
		/// Casts without checking; the index must be within range.
		/// </summary>
		internal Scale GetScale(int index)
		{
			return (Scale) List[index];
		}
		#endregion
	}
}
