/*
 * Pairs a float with a unit type and converts it to and from text. A trailing % gives a
 * percentage, a trailing * a star weight, the word Auto an auto unit, and anything else pixels.
 */
namespace SysaVo.WinForms.Internal.Vector
{
	public struct Unit
	{
		private float m_value;
		private UnitType m_unitType;

		public Unit(float value,UnitType unitType)
		{
			this.m_value=value;
			this.m_unitType=unitType;
		}

		public float Value
		{
			get
			{
				return(this.m_value);
			}
			set
			{
				this.m_value=value;
			}
		}

		public UnitType UnitType
		{
			get
			{
				return(this.m_unitType);
			}
			set
			{
				this.m_unitType=value;
			}
		}

		public static Unit Parse(string value)
		{
			UnitType  unitType=UnitType.Pixel;

			if(value.EndsWith("%"))
			{
				unitType=UnitType.Percentage;
				value=value.Substring(0,value.Length-1);
			}
			else if(value.EndsWith("*"))
			{
				unitType=UnitType.Star;
				value=value.Substring(0,value.Length-1);

				// A bare * means a weight of 1, the same as 1*.
				if(value.Length==0)
				{
					value="1";
				}
			}
			else if(value=="Auto")
			{
				unitType=UnitType.Auto;
				// Auto always carries a value of 1.
				value="1";
			}
			return(new Unit(VectorUtils.ParseFloat(value),unitType));
		}

		public override string ToString()
		{
			string result=this.m_value.ToString();

			// Auto prints as the word alone, without its value.
			if(this.m_unitType==UnitType.Auto)
			{
				return("Auto");
			}

			if(this.m_unitType==UnitType.Percentage)
			{
				return(result+"%");
			}

			if(this.m_unitType==UnitType.Pixel)
			{
				return(result+"px");
			}
			return(result+"*");
		}
	}
}
