using System;
using System.Drawing;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Data of a command event. The fields are filled by whoever raises the event; a setup handler
	/// answers through size.
	/// </summary>
	public class CommandsEventArgs : EventArgs {
		/// <summary>The object the command was raised for, or null.</summary>
		public object obj;
		/// <summary>The command ID; for an external handler, the pushed item number.</summary>
		public int nID;
		/// <summary>Index of the command in its collection, -1 when not given.</summary>
		public int nIndex;
		/// <summary>Extra value: the pushed item or its length (see ProcessPush), -1 when not given.</summary>
		public int nParam;
		/// <summary>Where the command was raised, in the source's client coordinates; (-1, -1) when not from a point.</summary>
		public Point pt;
		/// <summary>What a setup handler is asked for.</summary>
		public CommandEventNotify nNotify;
		/// <summary>Answer to GetSelectorLayout: columns (Width) and rows (Height); empty for the default.</summary>
		public Size size;
		/// <summary>The context the command menu was opened for, or null.</summary>
		public ICommandContext context;

		public CommandsEventArgs(int nID, int nParam) {
			this.nID = nID;
			this.nParam = nParam;
			this.nIndex = -1;
			this.pt = new Point(-1, -1);
		}

		public CommandsEventArgs(object obj, int nID, int nIndex, int x, int y) {
			this.obj = obj;
			this.nID = nID;
			this.nIndex = nIndex;
			this.nParam = -1;
			this.pt = new Point(x, y);
		}
	}

	/// <summary>
	/// Data for drawing one command entry. Unlike DrawItemEventArgs, State can be changed.
	/// </summary>
	public class DrawItemCmdEventArgs : EventArgs {
		private Graphics graphics;
		private Font font;
		private Rectangle bounds;
		private int index;
		private DrawItemCmdState state;
		private int param;
		private int data;

		public DrawItemCmdEventArgs(Graphics graphics, Font font, Rectangle bounds, int index, DrawItemCmdState state, int param, int data) {
			this.graphics = graphics;
			this.font = font;
			this.bounds = bounds;
			this.index = index;
			this.state = state;
			this.param = param;
			this.data = data;
		}

		public Graphics Graphics {
			get { return graphics; }
		}

		/// <summary>The font to draw with, or null for the painter's font.</summary>
		public Font Font {
			get { return font; }
		}

		public Rectangle Bounds {
			get { return bounds; }
		}

		public int Index {
			get { return index; }
		}

		public DrawItemCmdState State {
			get { return state; }
			set { state = value; }
		}

		/// <summary>The command index or item number the entry stands for.</summary>
		public int Param {
			get { return param; }
		}

		public int Data {
			get { return data; }
		}
	}

	/// <summary>
	/// Data for measuring one command entry; the painter sets ItemWidth and ItemHeight.
	/// </summary>
	public class MeasureItemCmdEventArgs : EventArgs {
		private Graphics graphics;
		private Font font;
		private int index;
		private int param;
		private int itemWidth;
		private int itemHeight;

		public MeasureItemCmdEventArgs(Graphics graphics, Font font, int index, int param) {
			this.graphics = graphics;
			this.font = font;
			this.index = index;
			this.param = param;
		}

		public Graphics Graphics {
			get { return graphics; }
		}

		/// <summary>The font to measure with, or null for the painter's font.</summary>
		public Font Font {
			get { return font; }
		}

		public int Index {
			get { return index; }
		}

		public int Param {
			get { return param; }
		}

		public int ItemWidth {
			get { return itemWidth; }
			set { itemWidth = value; }
		}

		public int ItemHeight {
			get { return itemHeight; }
			set { itemHeight = value; }
		}
	}
}
