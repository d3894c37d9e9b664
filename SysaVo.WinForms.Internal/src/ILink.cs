namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// A hyperlink attached to a hot spot (see SysaVo.WinForms.Link).
	/// </summary>
	public interface ILink {
		/// <summary>True when the link has no address and no script handler.</summary>
		bool IsEmpty { get; }
		/// <summary>The address resolved by the host and with its placeholders expanded.</summary>
		string FinalUrl { get; }
		/// <summary>A copy of the link for another owner and host.</summary>
		ILink Clone(IHotSpot owner, ILinkHost host);
	}

	/// <summary>
	/// The control or page that shows links: it resolves addresses and expands their placeholders.
	/// </summary>
	public interface ILinkHost {
		/// <summary>Raised by a link that has an address, so the host knows it must handle links.</summary>
		bool HasUrls { get; set; }
		string ResolveUrl(string url);
		string ExpandMacros(string url, IHotSpot owner);
	}
}
