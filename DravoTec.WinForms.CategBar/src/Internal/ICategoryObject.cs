namespace DravoTec.WinForms.CategBar.Internal
{
	using System.Windows.Forms;
	using System.Drawing;
	using DravoTec.WinForms;
	using SysaVo.WinForms.Internal;

	/// <summary>
	/// Provides a methods for category item drawing.
	/// </summary>
	public interface ICategoryObject
	{
		/// <summary>
		/// Gets or sets the text.
		/// </summary>
		string Text	{ get; set;	}

		/// <summary>
		/// Gets or sets the tag.
		/// </summary>
		object Tag	{ get; set;	}

		/// <summary>
		/// Gets or sets the picture.
		/// </summary>
		int Picture	{ get; set;	}

		/// <summary>
		/// Gets or sets the checked.
		/// </summary>
		bool Checked{ get; set; }

		/// <summary>
		/// Gets the parent.
		/// </summary>
		ICategoryObject Parent { get;}

		/// <summary>
		/// Gets or sets the category button checkbox flag.
		/// </summary>
		bool CheckBox{ get; set; }

		/// <summary>
		/// Gets or sets the category selectable flag.
		/// </summary>
		bool Selectable{ get;set; }

		/// <summary>
		/// Calculates the min size.
		/// </summary>
		/// <param name="gx"></param>
		/// <param name="font"></param>
		/// <param name="text"></param>
		/// <returns></returns>
		Size CalcMinSize(IGraphicsEx gx, Font font, string text);
	}
}
