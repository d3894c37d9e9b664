/*
 * Holds a single public AutoSave flag, which starts out false.
 */
using System.Drawing.Design;

namespace DravoTec.WinForms.Gauge
{
	internal class PersonalizeAttributes
	{
		public bool AutoSave;

		public void Save()
		{
			
		}
		
		public PersonalizeAttributes()
		{
		}
	}
}
