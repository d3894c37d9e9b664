/*
 * Holds one process-wide set of gauge library settings, such as performance flags, trace switches,
 * tooltip timing, margins, and font and scale factors, behind the lazily created Current instance.
 * Every setter passes its value to a PropertyManager under a PropertyIndex slot, keeps what the
 * manager returns in the backing field, and then raises Changed. Settings come in through
 * LoadConfiguration, either from a given reader or from a ConfigurationLoader, and go out through
 * Save, which writes only the slots the manager selects. On a plain load, settings absent from the
 * reader fall back through the Reset methods to the same defaults the constructor uses.
 */
using System;
using System.IO;
using SysaVo.WinForms.Internal;
using System.Reflection;
using System.Drawing.Design;

using SystemDrawing = System.Drawing;
using System.ComponentModel;
using SysaVo.WinForms;


namespace DravoTec.WinForms.Gauge
{
	/// <exclude/>
	[TypeConverter(typeof(ExpandableObjectConverter))]
	internal class AssemblySettings : IPersistable, IPropertyManagerContainer
	{
		/// <summary>
		/// Guards the first creation of s_current in InitializeCurrent so that racing threads build
		/// only one instance.
		/// </summary>
		private static object m_initializationLock = new object();
		/// <summary>
		/// The numeric and enum defaults below are used twice, as constructor starting values and
		/// as the values the matching Reset methods restore. Changing one constant therefore moves
		/// both.
		/// </summary>
		const PerformanceSettings	c_defaultPerformanceSettings		= PerformanceSettings.All;
		const int					c_defaultToolTipAutomaticDelay		= 500;
		const float					c_defaultLinearFontFactorSize		= 1.2f;
		const int					c_defaultCriticalPixelSize			= 4;
		const int					c_defaultDefaultMarginInPixel		= 3;
		/// <summary>
		/// The division is by 100.0, so it is done in double and gives 0.2. Written as 20/100, it
		/// would be integer division and give 0.
		/// </summary>
		const double				c_defaultAutoScaleExpansionInPercent  = 20/100.0;
		/// <summary>
		/// Declared const because the DefaultValue attribute on
		/// ToleranceWithBorderCollidingInPercent needs a compile-time constant.
		/// </summary>
		const float					c_defaultToleranceWithBorderCollidingInPercent = 0.01F;

		/// <summary>
		/// The single shared instance. It is only assigned inside InitializeCurrent and is read
		/// through Current.
		/// </summary>
		private static AssemblySettings	s_current;

		/// <summary>
		/// The backing fields hold the values returned by Properties.Set or Properties.Reset. Save
		/// writes these fields directly. Fields not set in the constructor start at false or null,
		/// which is also what their Reset methods restore.
		/// </summary>
		private PerformanceSettings m_performanceSettings;
		private bool m_usePerformanceCounter;
		private bool m_searchResourceInFileSystemFirst;
		private string m_startingTemplate;
		private bool m_xmlTreeTraceEnabled;
		private bool m_traceEnabled;
		private bool m_drawingTrace;
		private bool m_contextMenu;
		private int m_toolTipAutomaticDelay;
		private bool m_useToStringForToolTip;
		private bool m_disableRegionInvalidation;
		private float m_linearFontFactorSize;
		private bool m_thousandMarkerAtTop;
		private int m_criticalPixelSize;
		private bool m_clearCacheAfterUpdating;
		private int m_defaultMarginInPixel;
		private string m_resourcePath;
		private string m_scriptFolder;
		private double m_autoScaleExpansionInPercent;
		private float m_toleranceWithBorderCollidingInPercent;
		/// <summary>
		/// Set only after s_current has been assigned, so a caller that passes the unlocked check
		/// in InitializeCurrent finds the instance already stored.
		/// </summary>
		private static bool m_isInitialized;

		/// <exclude/>
		public event EventHandler Changed;

		/// <summary>
		/// Tracks the set and dirty state of each setting by the slot numbers in PropertyIndex,
		/// with names taken from PropertyNames. PropertyNames is static and is initialized before
		/// any instance field, so it is ready here.
		/// </summary>
		SysaVo.WinForms.Internal.PropertyManager	Properties = new SysaVo.WinForms.Internal.PropertyManager(PropertyNames, new int[0]);

		/// <summary>
		/// Not public, so instances come only from InitializeCurrent. Each value assigned here
		/// equals what the matching Reset method restores, so a fresh instance and a fully reset
		/// one agree.
		/// </summary>
		AssemblySettings()
		{
			m_performanceSettings		= c_defaultPerformanceSettings;
			m_toolTipAutomaticDelay		= c_defaultToolTipAutomaticDelay;
			m_linearFontFactorSize		= c_defaultLinearFontFactorSize;
			m_criticalPixelSize			= c_defaultCriticalPixelSize;
			m_defaultMarginInPixel		= c_defaultDefaultMarginInPixel;
			m_autoScaleExpansionInPercent = c_defaultAutoScaleExpansionInPercent;
			m_toleranceWithBorderCollidingInPercent = c_defaultToleranceWithBorderCollidingInPercent;
		}

		/// <exclude/>
		public static void LoadConfiguration(IPersistBase pers) 
		{
			// A non-null argument is loaded into Current through the explicit IPersistable.Load.
			// The argument is cast with "as", so something that is not an IPersistReader reaches
			// Load as null.
			if(pers != null)
				((IPersistable)Current).Load(pers as IPersistReader);
			else
			{
				// With no argument, a ConfigurationLoader fills Current under the "Core" name
				// instead. Both branches go through Current, so the singleton is created before
				// anything is loaded into it.
				ConfigurationLoader loader = new ConfigurationLoader();
				loader.Load(Current, "Core");
			}
		}

		/// <exclude/>
		public static void InitializeCurrent()
		{
			// This is the fast path once the instance exists. The check is repeated inside the
			// lock because another thread may have created the instance between this test and
			// acquiring the lock.
			if ( m_isInitialized )
				return;

			lock ( m_initializationLock )
			{
				if ( !m_isInitialized )
				{
					s_current = new AssemblySettings();
					m_isInitialized = true;
				}
			}
		}

		/// <exclude/>
		public static AssemblySettings Current
		{
			// Every read goes through InitializeCurrent, so the first access from any caller
			// creates the instance, and later reads return that same object.
			get
			{
				InitializeCurrent();
				return s_current;
			}
		}
        /// <exclude/>
		private void OnChanged()
		{
			// The null test skips the raise when no handler is attached. The setters call this
			// after storing their value, so handlers see the new value. Load and the Reset methods
			// do not call it.
			if ( Changed != null )
				Changed(this, EventArgs.Empty);
		}


	
	
		/// <summary>
		/// The designer edits this flags enum with an editor type named by an assembly-qualified
		/// string. That type is resolved only when a designer asks for it.
		/// </summary>
		[Editor(@"DravoTec.Designer.Gauge.EnumFlagsEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		/// <exclude/>
		public PerformanceSettings PerformanceSettings
		{
			get
			{				
			return m_performanceSettings;
			}
			set
			{				
			// The field takes whatever Properties.Set returns for slot 0 rather than the raw
			// argument. Changed is raised afterwards.
			m_performanceSettings = Properties.Set<PerformanceSettings>(value, PropertyIndex.PerformanceSettings);
			OnChanged();
			}
		}
	
	
	
		/// <exclude/>
		public double AutoScaleExpansionInPercent
		{
			get
			{				
			// Has no setter, so this value changes only through Load or
			// ResetAutoScaleExpansionInPercent. The fallback passed to Get is the same 0.2 the
			// constructor starts from.
			return Properties.Get(m_autoScaleExpansionInPercent,PropertyIndex.AutoScaleExpansionInPercent, c_defaultAutoScaleExpansionInPercent);
			}
		}
	
	
		/// <summary>
		/// This attribute value and ShouldSerializeToleranceWithBorderCollidingInPercent both tell
		/// the designer about persistence. Both rest on the same 0.01 constant.
		/// </summary>
		[DefaultValue(c_defaultToleranceWithBorderCollidingInPercent)]
		/// <exclude/>
		public float ToleranceWithBorderCollidingInPercent
		{
			get
			{				
			// The fallback passed to Get equals the constructor's starting value of 0.01.
			return Properties.Get(m_toleranceWithBorderCollidingInPercent,PropertyIndex.ToleranceWithBorderCollidingInPercent, c_defaultToleranceWithBorderCollidingInPercent);
			}
			set
			{				
			// The setters below all follow the same two steps. They store the manager's returned
			// value in the field, then raise Changed.
			m_toleranceWithBorderCollidingInPercent = Properties.Set<float>(value, PropertyIndex.ToleranceWithBorderCollidingInPercent);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public string ResourcePath
		{
			get
			{				
			// Starts as null and is reset to null, so callers must handle a missing path.
			return m_resourcePath;
			}
			set
			{				
			m_resourcePath = Properties.Set<string>(value, PropertyIndex.ResourcePath);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool UsePerformanceCounter
		{
			get
			{				
			return m_usePerformanceCounter;
			}
			set
			{				
			m_usePerformanceCounter = Properties.Set<bool>(value, PropertyIndex.UsePerformanceCounter);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool SearchResourceInFileSystemFirst
		{
			get
			{				
			return m_searchResourceInFileSystemFirst;
			}
			set
			{				
			m_searchResourceInFileSystemFirst = Properties.Set<bool>(value, PropertyIndex.SearchResourceInFileSystemFirst);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool ContextMenu
		{
			get
			{				
			return m_contextMenu;
			}
			set
			{				
			m_contextMenu = Properties.Set<bool>(value, PropertyIndex.ContextMenu);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public string StartingTemplate
		{
			get
			{				
			// Like ResourcePath, this starts as null and is reset to null.
			return m_startingTemplate;
			}
			set
			{				
			m_startingTemplate = Properties.Set<string>(value, PropertyIndex.StartingTemplate);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool XmlTreeTraceEnabled
		{
			get
			{				
			return m_xmlTreeTraceEnabled;
			}
			set
			{				
			m_xmlTreeTraceEnabled = Properties.Set<bool>(value, PropertyIndex.XmlTreeTraceEnabled);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool TraceEnabled
		{
			get
			{				
			return m_traceEnabled;
			}
			set
			{				
			m_traceEnabled = Properties.Set<bool>(value, PropertyIndex.TraceEnabled);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool DrawingTrace
		{
			get
			{				
			return m_drawingTrace;
			}
			set
			{				
			m_drawingTrace = Properties.Set<bool>(value, PropertyIndex.DrawingTrace);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public int ToolTipAutomaticDelay
		{
			get
			{				
			// Starts at 500 and is restored to 500 by ResetToolTipAutomaticDelay. The field is
			// returned directly without going through the manager.
			return m_toolTipAutomaticDelay;
			}
			set
			{				
			m_toolTipAutomaticDelay = Properties.Set<int>(value, PropertyIndex.ToolTipAutomaticDelay);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool UseToStringForToolTip
		{
			get
			{				
			return m_useToStringForToolTip;
			}
			set
			{				
			m_useToStringForToolTip = Properties.Set<bool>(value, PropertyIndex.UseToStringForToolTip);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool DisableRegionInvalidation
		{
			get
			{				
			return m_disableRegionInvalidation;
			}
			set
			{				
			m_disableRegionInvalidation = Properties.Set<bool>(value, PropertyIndex.DisableRegionInvalidation);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public float LinearFontFactorSize
		{
			get
			{				
			// The literal 1.2F here equals c_defaultLinearFontFactorSize. If the constant changes,
			// this fallback stays 1.2F unless it is edited too.
			return Properties.Get<float>(m_linearFontFactorSize,PropertyIndex.LinearFontFactorSize, 1.2F);
			}
			set
			{				
			m_linearFontFactorSize = Properties.Set<float>(value, PropertyIndex.LinearFontFactorSize);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool ThousandMarkerAtTop
		{
			get
			{				
			return m_thousandMarkerAtTop;
			}
			set
			{				
			m_thousandMarkerAtTop = Properties.Set<bool>(value, PropertyIndex.ThousandMarkerAtTop);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public int CriticalPixelSize
		{
			get
			{				
			// The fallback given here matches the constructor's starting value.
			return Properties.Get<int>(m_criticalPixelSize,PropertyIndex.CriticalPixelSize, c_defaultCriticalPixelSize);
			}
			set
			{				
			m_criticalPixelSize = Properties.Set<int>(value, PropertyIndex.CriticalPixelSize);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public bool ClearCacheAfterUpdating
		{
			get
			{				
			return m_clearCacheAfterUpdating;
			}
			set
			{				
			m_clearCacheAfterUpdating = Properties.Set<bool>(value, PropertyIndex.ClearCacheAfterUpdating);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public int DefaultMarginInPixel
		{
			get
			{				
			// The fallback given here matches the constructor's starting value.
			return Properties.Get<int>(m_defaultMarginInPixel,PropertyIndex.DefaultMarginInPixel, c_defaultDefaultMarginInPixel);
			}
			set
			{				
			m_defaultMarginInPixel = Properties.Set<int>(value, PropertyIndex.DefaultMarginInPixel);
			OnChanged();
			}
		}
	
	
		/// <exclude/>
		public string ScriptFolder
		{
			get
			{				
			// Read-only, and no code in this class assigns m_scriptFolder. The value is therefore
			// null here, and Save and Load do not include it.
			return m_scriptFolder;
			}
		}
	



		/// <exclude/>
		PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			// The settings object holds only its own PropertyManager and no child settings
			// objects, and this returns null.
			return null;
		}

		/// <exclude/>
		[CLSCompliant(false)]
		protected virtual void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Writes this object's manager state to the stream at the given level and index. It
			// then reports whether any slot is set or dirty, so the caller can tell whether this
			// container carries anything.
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		/// <exclude/>
		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// The explicit interface members forward to protected virtual methods, so a derived
			// class that overrides them is still reached through the interface.
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		/// <exclude/>
		[CLSCompliant(false)]
		protected virtual void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Reads back the state that ResolveNestedProperties wrote. The same level and index
			// must be used for the data to line up.
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}
		
		/// <exclude/>
		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		/// <exclude/>
		protected virtual void ResetDirty()
		{
			// Clears the manager's dirty marks. Values and set marks are left to the manager.
			Properties.ResetDirty();
		}

		/// <exclude/>
		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		/// <exclude/>
		protected virtual void MakeSetDirty()
		{
			// Hands the manager the job of marking its set slots as dirty.
			Properties.MakeSetDirty();
		}

		/// <exclude/>
		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}



		/// <summary>
		/// Each constant equals the position of the same name in PropertyNames, for example 14 is
		/// "CriticalPixelSize" and 18 is "ToolTipAutomaticDelay". Adding or moving a setting means
		/// changing both lists in step, plus the Save and Load blocks.
		/// </summary>
		static class PropertyIndex
		{
		public const int PerformanceSettings = 0;
		public const int AutoScaleExpansionInPercent = 1;
		public const int ToleranceWithBorderCollidingInPercent = 2;
		public const int ResourcePath = 3;
		public const int UsePerformanceCounter = 4;
		public const int SearchResourceInFileSystemFirst = 5;
		public const int StartingTemplate = 6;
		public const int XmlTreeTraceEnabled = 7;
		public const int TraceEnabled = 8;
		public const int DrawingTrace = 9;
		public const int UseToStringForToolTip = 10;
		public const int DisableRegionInvalidation = 11;
		public const int LinearFontFactorSize = 12;
		public const int ThousandMarkerAtTop = 13;
		public const int CriticalPixelSize = 14;
		public const int ClearCacheAfterUpdating = 15;
		public const int DefaultMarginInPixel = 16;
		public const int ContextMenu = 17;
		public const int ToolTipAutomaticDelay = 18;
		}

		/// <summary>
		/// Passed to the PropertyManager as the slot names, and indexed by the PropertyIndex
		/// constants. It holds 19 entries, matching slots 0 to 18.
		/// </summary>
		static readonly string[] PropertyNames = new string[] 
			{"PerformanceSettings", 
			 "AutoScaleExpansionInPercent", 
			 "ToleranceWithBorderCollidingInPercent", 
			 "ResourcePath", 
			 "UsePerformanceCounter", 
			 "SearchResourceInFileSystemFirst", 
			 "StartingTemplate", 
			 "XmlTreeTraceEnabled", 
			 "TraceEnabled", 
			 "DrawingTrace", 
			 "UseToStringForToolTip", 
			 "DisableRegionInvalidation", 
			 "LinearFontFactorSize", 
			 "ThousandMarkerAtTop", 
			 "CriticalPixelSize", 
			 "ClearCacheAfterUpdating", 
			 "DefaultMarginInPixel", 
			 "ContextMenu", 
			 "ToolTipAutomaticDelay"};



		/// <summary>
		/// The explicit interface member forwards to the protected virtual Save, so overrides in
		/// derived classes take part.
		/// </summary>
		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}
		
		/// <exclude/>
		[CLSCompliant(false)]
		protected virtual void Save(IPersistWriter writer)
		{
			bool logic = false;
			if (logic)
				return;
			
			// The manager saves its own state before any setting is written.
			Properties.Save(writer);
			PersistableStyle style = writer.Style;
			// Each setting is written only when the manager reports its slot as needing
			// serialization for this writer. The blocks run in PropertyIndex order and use the
			// PropertyNames strings as keys.
			if (Properties.ShouldSerialize(writer, PropertyIndex.PerformanceSettings))
			{
			// The enum is written as its ulong value together with its type, so ReadEnum in Load
			// can convert it back to PerformanceSettings.
			writer.WriteEnum("PerformanceSettings", (ulong)m_performanceSettings, typeof(PerformanceSettings));
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.AutoScaleExpansionInPercent))
			{
			writer.Write("AutoScaleExpansionInPercent", m_autoScaleExpansionInPercent);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.ToleranceWithBorderCollidingInPercent))
			{
			writer.Write("ToleranceWithBorderCollidingInPercent", m_toleranceWithBorderCollidingInPercent);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.ResourcePath))
			{
			writer.Write("ResourcePath", m_resourcePath);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.UsePerformanceCounter))
			{
			writer.Write("UsePerformanceCounter", m_usePerformanceCounter);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.SearchResourceInFileSystemFirst))
			{
			writer.Write("SearchResourceInFileSystemFirst", m_searchResourceInFileSystemFirst);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.StartingTemplate))
			{
			writer.Write("StartingTemplate", m_startingTemplate);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.XmlTreeTraceEnabled))
			{
			writer.Write("XmlTreeTraceEnabled", m_xmlTreeTraceEnabled);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.TraceEnabled))
			{
			writer.Write("TraceEnabled", m_traceEnabled);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.DrawingTrace))
			{
			writer.Write("DrawingTrace", m_drawingTrace);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.UseToStringForToolTip))
			{
			writer.Write("UseToStringForToolTip", m_useToStringForToolTip);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.DisableRegionInvalidation))
			{
			writer.Write("DisableRegionInvalidation", m_disableRegionInvalidation);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.LinearFontFactorSize))
			{
			writer.Write("LinearFontFactorSize", m_linearFontFactorSize);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.ThousandMarkerAtTop))
			{
			writer.Write("ThousandMarkerAtTop", m_thousandMarkerAtTop);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.CriticalPixelSize))
			{
			writer.Write("CriticalPixelSize", m_criticalPixelSize);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.ClearCacheAfterUpdating))
			{
			writer.Write("ClearCacheAfterUpdating", m_clearCacheAfterUpdating);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.DefaultMarginInPixel))
			{
			writer.Write("DefaultMarginInPixel", m_defaultMarginInPixel);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.ContextMenu))
			{
			writer.Write("ContextMenu", m_contextMenu);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.ToolTipAutomaticDelay))
			{
			writer.Write("ToolTipAutomaticDelay", m_toolTipAutomaticDelay);
			}
		}
		
		/// <summary>
		/// Forwards to the protected virtual Load, the same way the IPersistable.Save member does.
		/// </summary>
		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}
		
		/// <exclude/>
		[CLSCompliant(false)]
		protected virtual void Load(IPersistReader reader)
		{
			bool logic = false;
			if (logic)
				return;
				
			// The manager loads its own state first, so that the ShouldSerialize checks below use
			// the loaded state.
			Properties.Load(reader);
			PersistableStyle style = reader.Style;
			// A plain load starts from a clean state, so every setting absent from the reader is
			// put back by its Reset method. With PersistableStyle.Reload, settings not found in the
			// reader keep their current values.
			bool reset = (style & PersistableStyle.Reload) == 0;
			// The flag is cleared before each setting. Without that, a hit on one setting would
			// stop the next missing one from being reset.
			bool found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.PerformanceSettings))
			{
			// ReadEnum reports through found whether the key exists. The field and the manager
			// slot change only on a hit.
			PerformanceSettings val_m_performanceSettings = (PerformanceSettings)reader.ReadEnum("PerformanceSettings", typeof(PerformanceSettings), out found);
			if (found)
			{
				m_performanceSettings = Properties.Set(val_m_performanceSettings, PropertyIndex.PerformanceSettings);
			}
			}
			// Example: on a plain load whose reader has no PerformanceSettings key, found stays
			// false and ResetPerformanceSettings puts back PerformanceSettings.All. The same
			// applies when the manager skips the slot, because found is never set.
			if (reset && !found)
				ResetPerformanceSettings();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.AutoScaleExpansionInPercent))
			{
			// The local is given a value before the ref call, as C# requires definite assignment
			// for ref arguments. The value is stored only when Read returns true, so this 0 never
			// reaches the field.
			double val_m_autoScaleExpansionInPercent = 0;
			found = reader.Read("AutoScaleExpansionInPercent", ref val_m_autoScaleExpansionInPercent);
			if (found)
			{
				m_autoScaleExpansionInPercent = Properties.Set(val_m_autoScaleExpansionInPercent, PropertyIndex.AutoScaleExpansionInPercent);
			}
			}
			if (reset && !found)
				ResetAutoScaleExpansionInPercent();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.ToleranceWithBorderCollidingInPercent))
			{
			float val_m_toleranceWithBorderCollidingInPercent = 0;
			found = reader.Read("ToleranceWithBorderCollidingInPercent", ref val_m_toleranceWithBorderCollidingInPercent);
			if (found)
			{
				m_toleranceWithBorderCollidingInPercent = Properties.Set(val_m_toleranceWithBorderCollidingInPercent, PropertyIndex.ToleranceWithBorderCollidingInPercent);
			}
			}
			if (reset && !found)
				ResetToleranceWithBorderCollidingInPercent();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.ResourcePath))
			{
			// For string settings, a missing key leaves the local at null, and null is then not
			// stored.
			string val_m_resourcePath = null;
			found = reader.Read("ResourcePath", ref val_m_resourcePath);
			if (found)
			{
				m_resourcePath = Properties.Set(val_m_resourcePath, PropertyIndex.ResourcePath);
			}
			}
			if (reset && !found)
				ResetResourcePath();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.UsePerformanceCounter))
			{
			bool val_m_usePerformanceCounter = false;
			found = reader.Read("UsePerformanceCounter", ref val_m_usePerformanceCounter);
			if (found)
			{
				m_usePerformanceCounter = Properties.Set(val_m_usePerformanceCounter, PropertyIndex.UsePerformanceCounter);
			}
			}
			if (reset && !found)
				ResetUsePerformanceCounter();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.SearchResourceInFileSystemFirst))
			{
			bool val_m_searchResourceInFileSystemFirst = false;
			found = reader.Read("SearchResourceInFileSystemFirst", ref val_m_searchResourceInFileSystemFirst);
			if (found)
			{
				m_searchResourceInFileSystemFirst = Properties.Set(val_m_searchResourceInFileSystemFirst, PropertyIndex.SearchResourceInFileSystemFirst);
			}
			}
			if (reset && !found)
				ResetSearchResourceInFileSystemFirst();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.StartingTemplate))
			{
			string val_m_startingTemplate = null;
			found = reader.Read("StartingTemplate", ref val_m_startingTemplate);
			if (found)
			{
				m_startingTemplate = Properties.Set(val_m_startingTemplate, PropertyIndex.StartingTemplate);
			}
			}
			if (reset && !found)
				ResetStartingTemplate();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.XmlTreeTraceEnabled))
			{
			bool val_m_xmlTreeTraceEnabled = false;
			found = reader.Read("XmlTreeTraceEnabled", ref val_m_xmlTreeTraceEnabled);
			if (found)
			{
				m_xmlTreeTraceEnabled = Properties.Set(val_m_xmlTreeTraceEnabled, PropertyIndex.XmlTreeTraceEnabled);
			}
			}
			if (reset && !found)
				ResetXmlTreeTraceEnabled();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.TraceEnabled))
			{
			bool val_m_traceEnabled = false;
			found = reader.Read("TraceEnabled", ref val_m_traceEnabled);
			if (found)
			{
				m_traceEnabled = Properties.Set(val_m_traceEnabled, PropertyIndex.TraceEnabled);
			}
			}
			if (reset && !found)
				ResetTraceEnabled();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.DrawingTrace))
			{
			bool val_m_drawingTrace = false;
			found = reader.Read("DrawingTrace", ref val_m_drawingTrace);
			if (found)
			{
				m_drawingTrace = Properties.Set(val_m_drawingTrace, PropertyIndex.DrawingTrace);
			}
			}
			if (reset && !found)
				ResetDrawingTrace();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.UseToStringForToolTip))
			{
			bool val_m_useToStringForToolTip = false;
			found = reader.Read("UseToStringForToolTip", ref val_m_useToStringForToolTip);
			if (found)
			{
				m_useToStringForToolTip = Properties.Set(val_m_useToStringForToolTip, PropertyIndex.UseToStringForToolTip);
			}
			}
			if (reset && !found)
				ResetUseToStringForToolTip();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.DisableRegionInvalidation))
			{
			bool val_m_disableRegionInvalidation = false;
			found = reader.Read("DisableRegionInvalidation", ref val_m_disableRegionInvalidation);
			if (found)
			{
				m_disableRegionInvalidation = Properties.Set(val_m_disableRegionInvalidation, PropertyIndex.DisableRegionInvalidation);
			}
			}
			if (reset && !found)
				ResetDisableRegionInvalidation();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.LinearFontFactorSize))
			{
			float val_m_linearFontFactorSize = 0;
			found = reader.Read("LinearFontFactorSize", ref val_m_linearFontFactorSize);
			if (found)
			{
				m_linearFontFactorSize = Properties.Set(val_m_linearFontFactorSize, PropertyIndex.LinearFontFactorSize);
			}
			}
			if (reset && !found)
				ResetLinearFontFactorSize();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.ThousandMarkerAtTop))
			{
			bool val_m_thousandMarkerAtTop = false;
			found = reader.Read("ThousandMarkerAtTop", ref val_m_thousandMarkerAtTop);
			if (found)
			{
				m_thousandMarkerAtTop = Properties.Set(val_m_thousandMarkerAtTop, PropertyIndex.ThousandMarkerAtTop);
			}
			}
			if (reset && !found)
				ResetThousandMarkerAtTop();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.CriticalPixelSize))
			{
			// The 0 here is only a placeholder. If the key is absent on a plain load,
			// ResetCriticalPixelSize restores 4 rather than leaving 0.
			int val_m_criticalPixelSize = 0;
			found = reader.Read("CriticalPixelSize", ref val_m_criticalPixelSize);
			if (found)
			{
				m_criticalPixelSize = Properties.Set(val_m_criticalPixelSize, PropertyIndex.CriticalPixelSize);
			}
			}
			if (reset && !found)
				ResetCriticalPixelSize();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.ClearCacheAfterUpdating))
			{
			bool val_m_clearCacheAfterUpdating = false;
			found = reader.Read("ClearCacheAfterUpdating", ref val_m_clearCacheAfterUpdating);
			if (found)
			{
				m_clearCacheAfterUpdating = Properties.Set(val_m_clearCacheAfterUpdating, PropertyIndex.ClearCacheAfterUpdating);
			}
			}
			if (reset && !found)
				ResetClearCacheAfterUpdating();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.DefaultMarginInPixel))
			{
			int val_m_defaultMarginInPixel = 0;
			found = reader.Read("DefaultMarginInPixel", ref val_m_defaultMarginInPixel);
			if (found)
			{
				m_defaultMarginInPixel = Properties.Set(val_m_defaultMarginInPixel, PropertyIndex.DefaultMarginInPixel);
			}
			}
			if (reset && !found)
				ResetDefaultMarginInPixel();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.ContextMenu))
			{
			bool val_m_contextMenu = false;
			found = reader.Read("ContextMenu", ref val_m_contextMenu);
			if (found)
			{
				m_contextMenu = Properties.Set(val_m_contextMenu, PropertyIndex.ContextMenu);
			}
			}
			if (reset && !found)
				ResetContextMenu();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.ToolTipAutomaticDelay))
			{
			int val_m_toolTipAutomaticDelay = 0;
			found = reader.Read("ToolTipAutomaticDelay", ref val_m_toolTipAutomaticDelay);
			if (found)
			{
				m_toolTipAutomaticDelay = Properties.Set(val_m_toolTipAutomaticDelay, PropertyIndex.ToolTipAutomaticDelay);
			}
			}
			// This is the last slot, number 18. Every PropertyIndex entry has its own
			// read-and-reset block above, in the same order as in Save.
			if (reset && !found)
				ResetToolTipAutomaticDelay();


		}

		/// <summary>
		/// Private, but found by name through the ComponentModel ShouldSerialize pattern. The
		/// designer persists PerformanceSettings only when its slot is set in the manager.
		/// </summary>
		[Obfuscation(Exclude=true)]
		private bool ShouldSerializePerformanceSettings() 
		{
			return Properties.IsSet(PropertyIndex.PerformanceSettings);
		}

		/// <summary>
		/// Hidden from IntelliSense. Designers still find it through the Reset naming pattern.
		/// Unlike the setter, it does not raise Changed.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetPerformanceSettings() 
		{
			// The field takes whatever Properties.Reset returns when given the constructor's
			// default, PerformanceSettings.All.
			m_performanceSettings = Properties.Reset(PropertyIndex.PerformanceSettings, c_defaultPerformanceSettings);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeAutoScaleExpansionInPercent() 
		{
			return Properties.IsSet(PropertyIndex.AutoScaleExpansionInPercent);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetAutoScaleExpansionInPercent() 
		{
			// Restores 0.2, the same as the constructor. Together with Load, this is the only way
			// the read-only AutoScaleExpansionInPercent value changes.
			m_autoScaleExpansionInPercent = Properties.Reset<double>(PropertyIndex.AutoScaleExpansionInPercent, c_defaultAutoScaleExpansionInPercent);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeToleranceWithBorderCollidingInPercent() 
		{
			return Properties.IsSet(PropertyIndex.ToleranceWithBorderCollidingInPercent);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetToleranceWithBorderCollidingInPercent() 
		{
			// Restores 0.01, the same value the DefaultValue attribute declares.
			m_toleranceWithBorderCollidingInPercent = Properties.Reset(PropertyIndex.ToleranceWithBorderCollidingInPercent, c_defaultToleranceWithBorderCollidingInPercent);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeResourcePath() 
		{
			return Properties.IsSet(PropertyIndex.ResourcePath);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetResourcePath() 
		{
			// The cast to string makes the generic argument explicit, since a bare null would give
			// no type to infer.
			m_resourcePath = Properties.Reset(PropertyIndex.ResourcePath, (string)null);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeUsePerformanceCounter() 
		{
			return Properties.IsSet(PropertyIndex.UsePerformanceCounter);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetUsePerformanceCounter() 
		{
			// Boolean settings reset to false, the same value an unassigned field starts with.
			m_usePerformanceCounter = Properties.Reset<bool>(PropertyIndex.UsePerformanceCounter, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeSearchResourceInFileSystemFirst() 
		{
			return Properties.IsSet(PropertyIndex.SearchResourceInFileSystemFirst);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetSearchResourceInFileSystemFirst() 
		{
			m_searchResourceInFileSystemFirst = Properties.Reset<bool>(PropertyIndex.SearchResourceInFileSystemFirst, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeStartingTemplate() 
		{
			return Properties.IsSet(PropertyIndex.StartingTemplate);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetStartingTemplate() 
		{
			// The cast to string again gives the generic Reset its type argument.
			m_startingTemplate = Properties.Reset(PropertyIndex.StartingTemplate, (string)null);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeXmlTreeTraceEnabled() 
		{
			return Properties.IsSet(PropertyIndex.XmlTreeTraceEnabled);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetXmlTreeTraceEnabled() 
		{
			m_xmlTreeTraceEnabled = Properties.Reset<bool>(PropertyIndex.XmlTreeTraceEnabled, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeTraceEnabled() 
		{
			return Properties.IsSet(PropertyIndex.TraceEnabled);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetTraceEnabled() 
		{
			m_traceEnabled = Properties.Reset<bool>(PropertyIndex.TraceEnabled, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeDrawingTrace() 
		{
			return Properties.IsSet(PropertyIndex.DrawingTrace);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetDrawingTrace() 
		{
			m_drawingTrace = Properties.Reset<bool>(PropertyIndex.DrawingTrace, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeUseToStringForToolTip() 
		{
			return Properties.IsSet(PropertyIndex.UseToStringForToolTip);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetUseToStringForToolTip() 
		{
			m_useToStringForToolTip = Properties.Reset<bool>(PropertyIndex.UseToStringForToolTip, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeDisableRegionInvalidation() 
		{
			return Properties.IsSet(PropertyIndex.DisableRegionInvalidation);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetDisableRegionInvalidation() 
		{
			m_disableRegionInvalidation = Properties.Reset<bool>(PropertyIndex.DisableRegionInvalidation, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeLinearFontFactorSize() 
		{
			return Properties.IsSet(PropertyIndex.LinearFontFactorSize);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetLinearFontFactorSize() 
		{
			// Restores the shared constant, which currently equals the 1.2F literal used as the
			// getter's fallback.
			m_linearFontFactorSize = Properties.Reset<float>(PropertyIndex.LinearFontFactorSize, c_defaultLinearFontFactorSize);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeThousandMarkerAtTop() 
		{
			return Properties.IsSet(PropertyIndex.ThousandMarkerAtTop);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetThousandMarkerAtTop() 
		{
			m_thousandMarkerAtTop = Properties.Reset<bool>(PropertyIndex.ThousandMarkerAtTop, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeCriticalPixelSize() 
		{
			return Properties.IsSet(PropertyIndex.CriticalPixelSize);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetCriticalPixelSize() 
		{
			// Restores 4, the same as the constructor and the getter's fallback. This is also what
			// replaces a missing CriticalPixelSize on a plain load.
			m_criticalPixelSize = Properties.Reset<int>(PropertyIndex.CriticalPixelSize, c_defaultCriticalPixelSize);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeClearCacheAfterUpdating() 
		{
			return Properties.IsSet(PropertyIndex.ClearCacheAfterUpdating);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetClearCacheAfterUpdating() 
		{
			m_clearCacheAfterUpdating = Properties.Reset<bool>(PropertyIndex.ClearCacheAfterUpdating, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeDefaultMarginInPixel() 
		{
			return Properties.IsSet(PropertyIndex.DefaultMarginInPixel);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetDefaultMarginInPixel() 
		{
			// Restores 3, the same as the constructor and the getter's fallback.
			m_defaultMarginInPixel = Properties.Reset<int>(PropertyIndex.DefaultMarginInPixel, c_defaultDefaultMarginInPixel);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeContextMenu() 
		{
			return Properties.IsSet(PropertyIndex.ContextMenu);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetContextMenu() 
		{
			// Resets to false, matching the field's starting value, since the constructor does not
			// assign this one.
			m_contextMenu = Properties.Reset<bool>(PropertyIndex.ContextMenu, false);
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeToolTipAutomaticDelay() 
		{
			return Properties.IsSet(PropertyIndex.ToolTipAutomaticDelay);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		/// <exclude/>
		public void ResetToolTipAutomaticDelay() 
		{
			// Restores 500, the same value the constructor starts from.
			m_toolTipAutomaticDelay = Properties.Reset<int>(PropertyIndex.ToolTipAutomaticDelay, c_defaultToolTipAutomaticDelay);
		}



	}


}
