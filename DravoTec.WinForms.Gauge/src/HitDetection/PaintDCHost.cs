/*
 * Adapts objects to hot spots for a paint host: BuildHotSpot passes through objects that already
 * implement IHotSpot, and HotSpot wraps a tool tip string and exposes it as its title.
 */
using System;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.HitDetection
{
	// PaintDCHost
	internal class PaintDCHost : IPaintDCHost
	{
		IHotSpot IPaintDCHost.BuildHotSpot(object obj)
		{
			// A non-IHotSpot object gives null, so no hot spot is built for it.
			return obj as IHotSpot;
		}
	}

	// HotSpot
	internal class HotSpot : IHotSpot, ICommandContext
	{
		private readonly string m_toolTip;

		public HotSpot(string toolTip)
		{
			m_toolTip = toolTip;				
		}		

		string IHotSpot.ID
		{
			get
			{
				throw new NotImplementedException();
			}
		}

		ILink IHotSpot.Link
		{
			get
			{
				throw new NotImplementedException();
			}
		}

		string IHotSpot.Title
		{
			get
			{
				// An empty tool tip yields a null title; for example, "" gives null while "Max"
				// gives "Max".
				if (m_toolTip != String.Empty)
					return m_toolTip;
				return null;
			}
		}

		int ICommandContext.GetCommandMenu(out string s)
		{
			throw new NotImplementedException();
		}

		void ICommandContext.OnCommandEvent(object sender, CommandsEventArgs command, ref bool changed)
		{
			throw new NotImplementedException();
		}
	}	
}
