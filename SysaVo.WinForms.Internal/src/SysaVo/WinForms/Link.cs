/*
 * Holds one hyperlink's settings: an address, a target, a post-back address, six script-handler
 * strings and a small flags word. A shared PropertyManager, indexed by the PropertyIndex
 * constants, tracks whether each of these has been set or changed. Setters and Load store values
 * through that manager, then recompute the macro-expansion bit from the address and let the host
 * know when addresses exist. Save and Load walk the properties in the same order. Human-readable
 * style persists only the Reload bit, while other styles persist the whole flags word. At run time
 * Init or a clone attaches an owner and host, and FinalUrl resolves the address through the host
 * and expands placeholders only when both are present and the address contains one.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;

#endregion

namespace SysaVo.WinForms
{
    /// <summary>
    /// ExpandableObjectConverter lets a property grid show a Link as a collapsible node whose
    /// public properties can be edited in place.
    /// </summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public sealed class Link : IPropertyManagerContainer, ILink, IPersistable, ICloneable
    {
        /// <summary>
        /// Fills the shared name table once per type. Each name's position must equal its constant
        /// in PropertyIndex (Url at 0 through Reload at 10), because every call into mProperties
        /// passes an index, not a name.
        /// </summary>
        static Link()
        {
            sPropertyNames = 
                new string[] {
                    "Url",
                    "Target",
                    "PostBackUrl",
                    "OnMouseOver",
                    "OnMouseOut",
                    "OnClick",
                    "OnMouseDown",
                    "OnMouseUp",
                    "OnContextMenu",
                    "Flags",
                    "Reload"
                 };
        }

        /// <summary>
        /// Indexes into sPropertyNames and into the per-property state of mProperties. Adding a
        /// property means appending a name and a matching constant, and keeping Save and Load in
        /// the same order.
        /// </summary>
        private static class PropertyIndex
        {
            public const int UrlIndex = 0;
            public const int TargetIndex = 1;
            public const int PostBackUrlIndex = 2;
            public const int OnMouseOverIndex = 3;
            public const int OnMouseOutIndex = 4;
            public const int OnClickIndex = 5;
            public const int OnMouseDownIndex = 6;
            public const int OnMouseUpIndex = 7;
            public const int OnContextMenuIndex = 8;
            public const int FlagsIndex = 9;
            public const int ReloadIndex = 10;
        }

        private static readonly string[] sPropertyNames;
        /// <summary>
        /// Per-instance tracker for the eleven named properties, built over the shared name table.
        /// The persisted setters, the resets, Save and Load all go through it.
        /// </summary>
        private PropertyManager mProperties = new PropertyManager(sPropertyNames, new int[0]);
        /// <summary>
        /// Holds both the derived ExpandMacros bit and the stored Reload2 bit. Load, ResetFlags,
        /// ResetReload and the Reload setter write it through Flags, while UpdateFlagMakeAbsolute
        /// changes it directly.
        /// </summary>
        private LinkFlags mFlags;

        private enum LinkFlags : int
        {
            /// <summary>
            /// Set when the address holds a placeholder (a '%' followed by a non-digit). It is
            /// recomputed by UpdateFlagMakeAbsolute rather than chosen by callers.
            /// </summary>
            ExpandMacros = 0x0001,
            /// <summary>
            /// Backing bit for the public Reload property.
            /// </summary>
            Reload2 = 0x0002
        }
        private string mUrl;
        private string mPostBackUrl;
        private string mTarget;
        private string mOnMouseOver;
        private string mOnMouseOut;
        private string mOnClick;
        private string mOnMouseDown;
        private string mOnMouseUp;
        private string mOnContextMenu;
        private PropertyManager.ContainerCollection Container
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Writes the manager's state under the given tag, then reports through the out parameters
        /// whether any property is set or any is dirty.
        /// </summary>
        private void SaveNestedProperties(System.IO.BinaryWriter output, int formatVersion, int tag, bool isWeb, out bool anyPropertySet, out bool anyPropertyDirty)
        {
            mProperties.SaveState(output, formatVersion, tag);
            anyPropertySet = mProperties.IsAnySet; 
            anyPropertyDirty = mProperties.IsAnyDirty;
        }


        void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter output, int formatVersion, int tag, bool isWeb, out bool anyPropertySet, out bool anyPropertyDirty)
        {
            SaveNestedProperties(output, formatVersion, tag, isWeb, out anyPropertySet, out anyPropertyDirty);
        }


        /// <summary>
        /// Reads back only the manager's set/dirty state for the tag. Fields such as mUrl are not
        /// assigned here; their values come from Load.
        /// </summary>
        private void RestoreNestedProperties(System.IO.BinaryReader input, int formatVersion, int tag, bool isWeb)
        {
            mProperties.RestoreFromState(input, formatVersion, tag);
        }

        void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader input, int formatVersion, int tag, bool isWeb)
        {
            RestoreNestedProperties(input, formatVersion, tag, isWeb);
        }

        /// <summary>
        /// Clears the dirty marks kept by mProperties; no field value changes.
        /// </summary>
        private void ResetDirtyState()
        {
            mProperties.ResetDirty();
        }

        void IPropertyManagerContainer.ResetDirty()
        {
            ResetDirtyState();
        }

        /// <summary>
        /// Delegates to mProperties.MakeSetDirty; no field value changes.
        /// </summary>
        private void ForceAllDirty()
        {
            mProperties.MakeSetDirty();
        }


        void IPropertyManagerContainer.MakeSetDirty()
        {
            ForceAllDirty();
        }

        void IPersistable.Save(IPersistWriter writer)
        {
            Save(writer);
        }

        /// <summary>
        /// Writes the manager's own state first, then each property the manager says should be
        /// serialized for this writer, in index order. Load reads them back in the same order.
        /// </summary>
        private void Save(IPersistWriter writer)
        {
            mProperties.Save(writer);
            // Human-readable output stores the Reload bit as a bool. Compact output stores the
            // whole flags word as an enum, including ExpandMacros, which Load recomputes from the
            // address anyway.
            bool verbose = (writer.Style & PersistableStyle.HumanReadable) != 0;
            if (mProperties.ShouldSerialize(writer, PropertyIndex.UrlIndex)) writer.Write("Url", mUrl);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.TargetIndex)) writer.Write("Target", mTarget);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.PostBackUrlIndex)) writer.Write("PostBackUrl", mPostBackUrl);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.OnMouseOverIndex)) writer.Write("OnMouseOver", mOnMouseOver);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.OnMouseOutIndex)) writer.Write("OnMouseOut", mOnMouseOut);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.OnClickIndex)) writer.Write("OnClick", mOnClick);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.OnMouseDownIndex)) writer.Write("OnMouseDown", mOnMouseDown);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.OnMouseUpIndex)) writer.Write("OnMouseUp", mOnMouseUp);
            if (mProperties.ShouldSerialize(writer, PropertyIndex.OnContextMenuIndex)) writer.Write("OnContextMenu", mOnContextMenu);
            // Exactly one of Reload or Flags is written per style, so a compact stream has no
            // Reload key and a human-readable one has no Flags key.
            if (verbose)
            {
                if (mProperties.ShouldSerialize(writer, PropertyIndex.ReloadIndex)) writer.Write("Reload", Reload);
            }
            else
            {
                if (mProperties.ShouldSerialize(writer, PropertyIndex.FlagsIndex)) writer.WriteEnum("Flags", (ulong)Flags, typeof(LinkFlags));
            }
        }


        void IPersistable.Load(IPersistReader reader)
        {
            Load(reader);
        }

        /// <summary>
        /// For each property, the field is assigned only when the key was found. When the key is
        /// missing, or the manager says the property should not be read, the property is reset to
        /// its default unless the reader style keeps old values.
        /// </summary>
        private void Load(IPersistReader reader)
        {
            string url;
            string target;
            string postBackUrl;
            string onMouseOver;
            string onMouseOut;
            string onClick;
            string onMouseDown;
            string onMouseUp;
            string onContextMenu;
            LinkFlags flags;
            bool reload;
            bool found;
            // Loaded before any ShouldSerialize check below, matching Save, which wrote the
            // manager's state first.
            mProperties.Load(reader);
            bool verbose = (reader.Style & PersistableStyle.HumanReadable) != 0;
            // Without KeepOldValues, anything absent is reset. For example, input holding only Url
            // sets mUrl and resets Target, PostBackUrl, the six handlers and the flag property of
            // the current style.
            bool resetMissing = (reader.Style & PersistableStyle.KeepOldValues) == 0;

            // found is cleared before each block, so a skipped ShouldSerialize check counts as
            // missing instead of reusing the previous property's result.
            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.UrlIndex))
            {
                url = null;
                found = reader.Read("Url", ref url);
                if (found) mUrl = mProperties.Set<string>(url, PropertyIndex.UrlIndex);
            }
            if (resetMissing && !found) ResetUrl();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.TargetIndex))
            {
                target = null;
                found = reader.Read("Target", ref target);
                if (found) mTarget = mProperties.Set<string>(target, PropertyIndex.TargetIndex);
            }
            if (resetMissing && !found) ResetTarget();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.PostBackUrlIndex))
            {
                postBackUrl = null;
                found = reader.Read("PostBackUrl", ref postBackUrl);
                if (found) mPostBackUrl = mProperties.Set<string>(postBackUrl, PropertyIndex.PostBackUrlIndex);
            }
            if (resetMissing && !found) ResetPostBackUrl();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.OnMouseOverIndex))
            {
                onMouseOver = null;
                found = reader.Read("OnMouseOver", ref onMouseOver);
                if (found) mOnMouseOver = mProperties.Set<string>(onMouseOver, PropertyIndex.OnMouseOverIndex);
            }
            if (resetMissing && !found) ResetOnMouseOver();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.OnMouseOutIndex))
            {
                onMouseOut = null;
                found = reader.Read("OnMouseOut", ref onMouseOut);
                if (found) mOnMouseOut = mProperties.Set<string>(onMouseOut, PropertyIndex.OnMouseOutIndex);
            }
            if (resetMissing && !found) ResetOnMouseOut();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.OnClickIndex))
            {
                onClick = null;
                found = reader.Read("OnClick", ref onClick);
                if (found) mOnClick = mProperties.Set<string>(onClick, PropertyIndex.OnClickIndex);
            }
            if (resetMissing && !found) ResetOnClick();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.OnMouseDownIndex))
            {
                onMouseDown = null;
                found = reader.Read("OnMouseDown", ref onMouseDown);
                if (found) mOnMouseDown = mProperties.Set<string>(onMouseDown, PropertyIndex.OnMouseDownIndex);
            }
            if (resetMissing && !found) ResetOnMouseDown();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.OnMouseUpIndex))
            {
                onMouseUp = null;
                found = reader.Read("OnMouseUp", ref onMouseUp);
                if (found) mOnMouseUp = mProperties.Set<string>(onMouseUp, PropertyIndex.OnMouseUpIndex);
            }
            if (resetMissing && !found) ResetOnMouseUp();

            found = false;
            if (mProperties.ShouldSerialize(reader, PropertyIndex.OnContextMenuIndex))
            {
                onContextMenu = null;
                found = reader.Read("OnContextMenu", ref onContextMenu);
                if (found) mOnContextMenu = mProperties.Set<string>(onContextMenu, PropertyIndex.OnContextMenuIndex);
            }
            if (resetMissing && !found) ResetOnContextMenu();

            // The style decides which of the two flag properties is read, mirroring Save. The
            // other one is neither read nor reset.
            if (verbose)
            {
                found = false;
                if (mProperties.ShouldSerialize(reader, PropertyIndex.ReloadIndex))
                {
                    // The new flag value is worked out even when "Reload" is absent, because reload
                    // starts false. It is applied only when the key was found, so a missing key
                    // leaves the flags alone unless the reset below applies.
                    reload = false;
                    found = reader.Read("Reload", ref reload);
                    if (reload)
                        flags = Flags | LinkFlags.Reload2;
                    else
                        flags = Flags & ~LinkFlags.Reload2;
                    if (found) Flags = mProperties.Set<LinkFlags>(flags, PropertyIndex.ReloadIndex);
                }
                if (resetMissing && !found) ResetReload();
            }
            else
            {
                found = false;
                if (mProperties.ShouldSerialize(reader, PropertyIndex.FlagsIndex))
                {
                    // ReadEnum returns a raw number, which is narrowed through int to LinkFlags
                    // and applied only when found.
                    flags = (LinkFlags)(int)reader.ReadEnum("Flags", typeof(LinkFlags), out found);
                    if (found) Flags = mProperties.Set<LinkFlags>(flags, PropertyIndex.FlagsIndex);
                }
                // ResetFlags passes 0 as the default for the whole word, which covers ExpandMacros
                // too. UpdateFlagMakeAbsolute below sets that bit again when the address has a
                // placeholder.
                if (resetMissing && !found) ResetFlags();
            }
            // Runs after every field is loaded, so the ExpandMacros bit is derived from the new
            // address and the host check sees the new mUrl and mPostBackUrl.
            UpdateFlagMakeAbsolute();
            UpdateLinkHasUrls();
        }

        /// <summary>
        /// The designer finds ShouldSerialize{Name} methods by reflection even when private. A
        /// property counts as worth saving once the manager reports it set.
        /// </summary>
        private bool ShouldSerializeUrl()
        {
            return mProperties.IsSet(PropertyIndex.UrlIndex);

        }

        /// <summary>
        /// Reset{Name} is the matching designer pattern. Whatever the manager returns for the null
        /// default is stored back in the field.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetUrl()
        {
            mUrl = mProperties.Reset<string>(PropertyIndex.UrlIndex, null);
        }

        private bool ShouldSerializeTarget()
        {
            return mProperties.IsSet(PropertyIndex.TargetIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetTarget()
        {
            mTarget = mProperties.Reset<string>(PropertyIndex.TargetIndex, null);
        }

        private bool ShouldSerializePostBackUrl()
        {
            return mProperties.IsSet(PropertyIndex.PostBackUrlIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetPostBackUrl()
        {
            mPostBackUrl = mProperties.Reset<string>(PropertyIndex.PostBackUrlIndex, null);
        }

        private bool ShouldSerializeOnMouseOver()
        {
            return mProperties.IsSet(PropertyIndex.OnMouseOverIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOnMouseOver()
        {
            mOnMouseOver = mProperties.Reset<string>(PropertyIndex.OnMouseOverIndex, null);
        }

        private bool ShouldSerializeOnMouseOut()
        {
            return mProperties.IsSet(PropertyIndex.OnMouseOutIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOnMouseOut()
        {
            mOnMouseOut = mProperties.Reset<string>(PropertyIndex.OnMouseOutIndex, null);
        }

        private bool ShouldSerializeOnClick()
        {
            return mProperties.IsSet(PropertyIndex.OnClickIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOnClick()
        {
            mOnClick = mProperties.Reset<string>(PropertyIndex.OnClickIndex, null);
        }

        private bool ShouldSerializeOnMouseDown()
        {
            return mProperties.IsSet(PropertyIndex.OnMouseDownIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOnMouseDown()
        {
            mOnMouseDown = mProperties.Reset<string>(PropertyIndex.OnMouseDownIndex, null);
        }

        private bool ShouldSerializeOnMouseUp()
        {
            return mProperties.IsSet(PropertyIndex.OnMouseUpIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOnMouseUp()
        {
            mOnMouseUp = mProperties.Reset<string>(PropertyIndex.OnMouseUpIndex, null);
        }

        private bool ShouldSerializeOnContextMenu()
        {
            return mProperties.IsSet(PropertyIndex.OnContextMenuIndex);

        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOnContextMenu()
        {
            mOnContextMenu = mProperties.Reset<string>(PropertyIndex.OnContextMenuIndex, null);
        }


        private bool ShouldSerializeFlags()
        {
            return mProperties.IsSet(PropertyIndex.FlagsIndex);
        }

        /// <summary>
        /// The default of 0 covers the whole word, so it takes in both the Reload2 and ExpandMacros
        /// bits. Nothing here recomputes ExpandMacros.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetFlags()
        {
            Flags = mProperties.Reset<LinkFlags>(PropertyIndex.FlagsIndex, 0);
        }

        private bool ShouldSerializeReload()
        {
            return mProperties.IsSet(PropertyIndex.ReloadIndex);

        }

        /// <summary>
        /// The default passed is the current word with only Reload2 cleared, so ExpandMacros
        /// survives. For example, a word of 3 (both bits) resets to 1.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetReload()
        {
            Flags = mProperties.Reset<LinkFlags>(PropertyIndex.ReloadIndex, Flags & ~LinkFlags.Reload2);
        }

        /// <summary>
        /// Leaves owner and host null, so FinalUrl returns the address unresolved and unexpanded
        /// until Init attaches them.
        /// </summary>
        public Link()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public Link(IHotSpot owner, ILinkHost host)
        {
            Init(owner, host);
        }

        private IHotSpot mOwner;
        private ILinkHost mHost;
        /// <summary>
        /// Attaches the owner used in placeholder expansion and the host used to resolve addresses.
        /// Calling UpdateLinkHasUrls here lets a link that already carries an address mark its new
        /// host.
        /// </summary>
        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Init(IHotSpot owner, ILinkHost host)
        {
            mOwner = owner;
            mHost = host;
            UpdateLinkHasUrls();
        }

        /// <summary>
        /// Attaches the link to an owner that is not necessarily a hot spot (for instance a
        /// category bar entry). Only an owner that implements IHotSpot takes part in placeholder
        /// expansion.
        /// </summary>
        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Init(object owner, ILinkHost host, bool postBack)
        {
            // The as cast turns an owner that is not an IHotSpot into null, which ExpandUrl treats
            // as no owner.
            Init(owner as IHotSpot, host);
            mPostBack = postBack;
        }

        private bool mPostBack;
        /// <summary>
        /// True when a click on the link is posted back to its owner through the host instead of
        /// opening the address. Set at run time by the owner and not saved.
        /// </summary>
        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool PostBack
        {
            get
            {
                return mPostBack;
            }
            set
            {
                mPostBack = value;
            }
        }

        private LinkFlags Flags
        {
            get
            {
                return mFlags;
            }
            set
            {
                mFlags = value;
            }
        }
        /// <summary>
        /// Null or empty addresses are returned unchanged. Otherwise the address is resolved
        /// through the host when one is attached, then passed to ExpandUrl. For example, with no
        /// host, "%ID%.htm" has ExpandMacros set but comes back unchanged, because expansion also
        /// needs a host.
        /// </summary>
        string ILink.FinalUrl
        {
            get
            {
                if (!string.IsNullOrEmpty(mUrl))
                {
                    string url;
                    if (mHost != null)
                        url = mHost.ResolveUrl(mUrl);
                    else
                        url = mUrl;
                    return this.ExpandUrl(url);
                }
                else
                    return mUrl;
            }
        }

        /// <summary>
        /// An empty-string Url counts as content, since only null passes the first test, while null
        /// or empty handlers count as absent. Target and PostBackUrl are not looked at.
        /// </summary>
        bool ILink.IsEmpty
        {
            get
            {
                return mUrl == null
                    && string.IsNullOrEmpty(mOnMouseOver) && string.IsNullOrEmpty(mOnMouseOut)
                    && string.IsNullOrEmpty(mOnClick) && string.IsNullOrEmpty(mOnMouseDown)
                    && string.IsNullOrEmpty(mOnMouseUp) && string.IsNullOrEmpty(mOnContextMenu);
            }
        }


        /// <summary>
        /// Scans each '%' and reports a placeholder when a next character exists and is not a
        /// digit. So "a%20b" gives false, "%ID%/x" gives true, and a lone trailing "%" gives false.
        /// </summary>
        private static bool IsUrlMacroPresent(string url)
        {
            if (url != null)
            {
                int index = 0;
                while ((index = url.IndexOf('%', index)) >= 0)
                {
                    if (index + 1 < url.Length && !char.IsDigit(url[index + 1]))
                    {
                        return true;
                    }
                    // Moves past this '%' so the next search starts after it. Without this step,
                    // IndexOf would return the same position forever.
                    ++index;
                }
            }
            return false;
        }

        /// <summary>
        /// Clears, then re-derives ExpandMacros from mUrl alone, whichever setter calls this.
        /// </summary>
        private void UpdateFlagMakeAbsolute()
        {
            mFlags &= ~LinkFlags.ExpandMacros;
            if (IsUrlMacroPresent(mUrl))
            {
                mFlags |= LinkFlags.ExpandMacros;
            }
        }

        /// <summary>
        /// Only ever raises HasUrls on the host; clearing both addresses later does not lower it.
        /// </summary>
        private void UpdateLinkHasUrls()
        {
            if (mHost != null && (mUrl != null || mPostBackUrl != null))
            {
                mHost.HasUrls = true;
            }
        }

        ILink ILink.Clone(IHotSpot owner, ILinkHost host)
        {
            // The copy is shallow and starts with the original's strings, flags and property
            // manager; the manager is a struct, so later sets and resets on one do not reach the
            // other. Only the owner and host are replaced.
            Link link = (Link)this.MemberwiseClone();
            link.mOwner = owner;
            link.mHost = host;
            return link;
        }

        /// <summary>
        /// Expands only when the address was found to hold a placeholder and both owner and host
        /// are attached. In every other case the input comes back as it was.
        /// </summary>
        internal string ExpandUrl(string url)
        {
            if ((mFlags & LinkFlags.ExpandMacros) != 0 && mOwner != null && mHost != null)
            {
                return mHost.ExpandMacros(url, mOwner);
            }
            else
            return url;
        }

        /// <summary>
        /// Fixed text; through ExpandableObjectConverter this is what a property grid shows on the
        /// collapsed Link row.
        /// </summary>
        public override string ToString()
        {
            return "Hyperlink";
        }


        #region Properties

        [DefaultValue(null)]
        [NotifyParentProperty(true)]
        [DocumentedDescription("Link.Url")]
        public string Url
        {
            get
            {
                return mUrl;
            }
            // Stores through the manager, then refreshes the ExpandMacros bit and the host's
            // HasUrls, the same two steps Load ends with.
            set
            {
                mUrl = mProperties.Set<string>(value, PropertyIndex.UrlIndex);
                UpdateFlagMakeAbsolute();
                UpdateLinkHasUrls();
            }
        }

        [NotifyParentProperty(true)]
        [DefaultValue(null)]
        [DocumentedDescription("Link.Target")]
        public string Target
        {
            get
            {
                return mTarget;
            }
            set
            {
                mTarget = mProperties.Set<string>(value, PropertyIndex.TargetIndex);
            }
        }

        [DocumentedDescription("Link.Reload")]
        [NotifyParentProperty(true)]
        [DefaultValue(false)]
        public bool Reload 
        { 
            get
            {
                // Reload has no field of its own; it reads the Reload2 bit of the flags word.
                return (Flags & LinkFlags.Reload2) != 0;
            }
            set
            {
                LinkFlags flags = Flags;

                // The bool returned under ReloadIndex decides the bit. The resulting word is then
                // stored under FlagsIndex too, so both indices the two Save styles check go
                // through the manager. For example, Reload = true on a word of 1 yields 3.
                if (mProperties.Set<bool>(value, PropertyIndex.ReloadIndex))
                    flags |= LinkFlags.Reload2;
                else
                    flags &= ~LinkFlags.Reload2;

                Flags = mProperties.Set<LinkFlags>(flags, PropertyIndex.FlagsIndex);
            }
        }


        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        [NotifyParentProperty(true)]
        [DefaultValue(null)]
        [DocumentedDescription("Link.Url")]
        public string PostBackUrl
        {
            get
            {
                return mPostBackUrl;
            }
            set
            {
                // PostBackUrl does not affect ExpandMacros, so only HasUrls is refreshed.
                mPostBackUrl = mProperties.Set<string>(value, PropertyIndex.PostBackUrlIndex);
                UpdateLinkHasUrls();
            }
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string OnMouseOver
        {
            get
            {
                return mOnMouseOver;
            }
            // Refreshes ExpandMacros like the other handler setters; the bit still depends on mUrl
            // alone.
            set
            {
                mOnMouseOver = mProperties.Set<string>(value, PropertyIndex.OnMouseOverIndex);
                UpdateFlagMakeAbsolute();
            }
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string OnMouseOut
        {
            get
            {
                return mOnMouseOut;
            }
            set
            {
                mOnMouseOut = mProperties.Set<string>(value, PropertyIndex.OnMouseOutIndex);
                UpdateFlagMakeAbsolute();
            }
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string OnClick
        {
            get
            {
                return mOnClick;
            }
            set
            {
                mOnClick = mProperties.Set<string>(value, PropertyIndex.OnClickIndex);
                UpdateFlagMakeAbsolute();
            }
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string OnMouseDown
        {
            get
            {
                return mOnMouseDown;
            }
            set
            {
                mOnMouseDown = mProperties.Set<string>(value, PropertyIndex.OnMouseDownIndex);
                UpdateFlagMakeAbsolute();
            }
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string OnMouseUp
        {
            get
            {
                return mOnMouseUp;
            }
            set
            {
                mOnMouseUp = mProperties.Set<string>(value, PropertyIndex.OnMouseUpIndex);
                UpdateFlagMakeAbsolute();
            }
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string OnContextMenu
        {
            get
            {
                return mOnContextMenu;
            }
            set
            {
                mOnContextMenu = mProperties.Set<string>(value, PropertyIndex.OnContextMenuIndex);
                UpdateFlagMakeAbsolute();
            }
        }           


        #endregion

        #region ICloneable Members

        /// <summary>
        /// Keeps the same owner and host. For a copy under a different owner or host, call
        /// ILink.Clone directly.
        /// </summary>
        object ICloneable.Clone()
        {
            return ((ILink)this).Clone(mOwner, mHost);
        }

        #endregion

    }
}
