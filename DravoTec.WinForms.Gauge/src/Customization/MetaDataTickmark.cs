/*
 * Defines tickmark metadata whose base is always built with vertical orientation, and whose copy
 * constructor backs Clone so a clone stays a MetaDataTickmark.
 */
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge.Customization
{
	public sealed class MetaDataTickmark : CenteredMetaDataNonComposite
	{
		#region Methods

		public MetaDataTickmark(string location) : base(location, Orientation.Vertical)
		{
		}

		public MetaDataTickmark(MetaDataTickmark tickmark): base(tickmark)
		{
		}

    public override object Clone()
    {
      return new MetaDataTickmark(this);
    }
    #endregion
	}
}
