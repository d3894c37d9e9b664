namespace SysaVo.WinForms.Internal.UI {
	/// <summary>
	/// Button styles applied by ControlStyleUtils.ApplyButtonStyles.
	/// </summary>
	public enum ButtonStyles {
		Standard,
		Checked
	}
}
