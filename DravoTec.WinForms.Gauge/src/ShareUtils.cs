using System;
using System.Collections;
using System.Diagnostics;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Collections.Specialized;
using System.Drawing.Drawing2D;
using System.Reflection;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.VectorialEngine;
using System.Drawing;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge {

    public class ShareUtils : Object {

	
		//Designer/Gauge related
		public const string AssemblyCulture     = "Culture=neutral";
		public const string AssemblyStrongName  = "PublicKeyToken=a1878e2052c08dce";
		public const string AssemblyNameSuffix  = "Culture=neutral, PublicKeyToken=a1878e2052c08dce, Version = 8.0.0.0";

		public const string DesignerAssemblyFileName = "DravoTec.Designer.Gauge.8";
		public const string DesignerNamespace = "DravoTec.Designer.Gauge";
		public const string DesignerAssemblyName = DesignerAssemblyFileName + ", Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce";

		/// <summary>
		/// Maps a span of pixelCount device pixels back through the inverse of the matrix and
		/// returns its length in world units. With a uniform scale of 2, a count of 10 gives 5.
		/// </summary>
		public static float ComputePixelSize(float pixelCount, Matrix matrix) {
			System.Drawing.PointF[] pts = new System.Drawing.PointF[2];
			pts[0] = new System.Drawing.PointF(0, 0);
			pts[1] = new System.Drawing.PointF(pixelCount, 0);
			// The transform is cloned because Invert changes the matrix in place, and the caller's
			// matrix must stay as it was. Invert throws if the matrix is not invertible, for
			// example when the scale is zero.
			using (Matrix clonedMatrix = matrix.Clone()) {
				clonedMatrix.Invert();
				clonedMatrix.TransformPoints(pts);
			}
			return EngineUtils.Distance(pts[0], pts[1]);
		}

		public static bool IsNumberType(Type type) {
			return type == typeof(float) || type == typeof(double) || type == typeof(int) || type == typeof(decimal) || type == typeof(short);
		}

		public static bool IsObfuscated(Type type) {
			throw new NotImplementedException("Not implemented at release.");
		}

		public static Type GetACorePublicType() {
			Type type = typeof(CharacterSets);
			return type;
		}

		/// <summary>
		/// Processes the context instance when using Refactoring.
		/// </summary>
		/// <param name="contextInstance">The context instance</param>
		/// <returns>The context instance.</returns>
		public static Object ProcessContextInstance(Object contextInstance) {
			return contextInstance;
		}

		public static Stream GetResourceStream(string resourceName) {
			// Resource names are built from the namespace of the type returned by
			// GetACorePublicType, followed by ".Res." and the given name. Renaming that namespace
			// or moving the Res folder breaks every lookup.
			string s = String.Format("{0}.Res.{1}", ShareUtils.GetACorePublicType().Namespace, resourceName);
			return ShareUtils.GetACorePublicType().Assembly.GetManifestResourceStream(s);
		}

		public static System.Drawing.Bitmap GetResourceBitmap(string resourceName) {
			// The ".png" suffix is appended here, so callers pass the bare name. The returned
			// Bitmap keeps reading from the stream, so the stream is left open on purpose.
			Stream resourceStream = ShareUtils.GetResourceStream(String.Format("{0}.png", resourceName));
			if (resourceStream == null) {
				throw new InvalidOperationException(String.Format("The image resource was not found. Name: {0} ", resourceName)); 
			}

			return new Bitmap(resourceStream);
		}

		
		///<summary> Reduces the given angle such that the equivalent angle is in the range [0,360]. </summary>
		public static float ReduceAngle(double angle) {
			// IEEERemainder rounds to the nearest multiple, so its result lies in [-180,180]. For
			// example, 350 gives -10, and adding 360 makes it 350 again. A result of exactly 0
			// stays 0, and 360 is never returned.
			double reduced = Math.IEEERemainder(angle, 360);
			if (reduced < 0) {
				reduced += 360;
			}
			return (float)reduced;
		}

		/// <summary>
		/// Reduces the given angle such that the equivalent angle is in the range [0,360].
		/// </summary>
		public static float ReduceAngle(float angle) {
			return ReduceAngle((double)angle);
		}

		/// <summary>
		/// A full turn of +360 or -360 is kept as it is, because % would turn it into 0 and erase
		/// the sweep. Other values keep their sign, so 370 gives 10 and -370 gives -10.
		/// </summary>
		public static float ReduceSweepAngle(float sweepAngle) {
			if (sweepAngle == 360f || sweepAngle == -360f) {
				return sweepAngle;
			}
			return sweepAngle % 360f;
		}

		/// <summary>
		/// Checks if a property is marked with the <see cref="BindableAttribute">BindableAttribute</see> attribute.
		/// </summary>
		/// <param name="property">The property.</param>
		/// <returns><b>True</b> if it is bindable, <b>false</b> otherwise.</returns>
		public static bool IsDataBindable(PropertyDescriptor property) {
			// Only the first attribute that matches decides the result. An attribute whose type is
			// named "EldevexBindableAttribute" is read through reflection, and a missing or non-bool
			// Bindable property on it throws.
			foreach (Attribute attr in property.Attributes) {
				if (attr.GetType() == typeof(BindableAttribute)) {
					BindableAttribute bAttr = (BindableAttribute)attr;
					return bAttr.Bindable;
				} else if (attr.GetType().Name == "EldevexBindableAttribute") {
					System.Reflection.PropertyInfo info = attr.GetType().GetProperty("Bindable");
					return (bool)info.GetValue(attr, new object[0]);
				}
			}

			return false;
		}

		public static Matrix CreateInvertedMatrix() {
			// This matrix flips the Y axis (y becomes -y), so positive angles run counterclockwise
			// as in math axes.
			return new Matrix(1, 0, 0, -1, 0, 0);
		}

		/// <summary>
		/// Creates the resource manager.
		/// </summary>
		/// <param name="resourceFileName">Name of the resource file.</param>
		public static System.Resources.ResourceManager CreateResourceManager(string resourceFileName) {
			Type type = ShareUtils.GetACorePublicType();
			System.Resources.ResourceManager resourceManager = new System.Resources.ResourceManager(String.Format("{0}.Res.{1}", type.Namespace, resourceFileName), type.Assembly);
			// IgnoreCase lets a lookup find a key even when the letter case of the key differs.
			resourceManager.IgnoreCase = true;
			return resourceManager;
		}

		public static int GetDecimalsCount(float value) {
			DecimalCountCalculator countCalculator = new DecimalCountCalculator(value);
			return countCalculator.DecimalCount;
		}

		public static int GetDecimalsCount(double value) {
			DecimalCountCalculator countCalculator = new DecimalCountCalculator(value);
			return countCalculator.DecimalCount;
		}

		/// <summary>
		/// Gets the angle of the specified point, according to the gauge coordinates system.
		/// </summary>
		/// <param name="pt">The point.</param>
		/// <returns>The angle of the point.</returns>
		public static float GetAngle(PointF pt) {
			// The axes are handled first so Atan never sees a division by zero. In gauge
			// coordinates 0 points along +X and 90 along +Y, with angles increasing
			// counterclockwise.
			if (pt.X == 0) {
				return (pt.Y >= 0 ? 90 : 270);
			}

			if (pt.Y == 0) {
				return (pt.X >= 0 ? 0 : 180);
			}

			// Atan only returns values in (-90,90), so the quadrant checks below move the result
			// into [0,360).
			float val = (float)(Math.Atan (pt.Y / pt.X) * 180 / Math.PI);

			// Take (-1,1) as an example. Atan gives -45, and adding 180 yields 135. For (1,-1),
			// Atan gives -45 and adding 360 yields 315.
			if (pt.X >= 0 && pt.Y > 0) {
				//Do nothing (angle is already good).
			} else if (pt.X < 0 && pt.Y > 0) {
				val = val + 180;
			} else if (pt.X < 0 && pt.Y < 0) {
				val = val + 180;
			} else {
				val = val + 360;
			}

			// A result of exactly 360 is folded to 0 to keep the output range at [0,360).
			return val == 360 ? 0 : val;
		}

		/// <summary>
		/// Gets the opppositeAngle of the given angle, based on the specified symetry axis.
		/// </summary>
		/// <param name="angle">The angle.</param>
		/// <param name="symetryAxis">The symetry axis.</param>
		/// <returns>The opposite angle.</returns>
		public static float GetOpppositeAngle(float angle, SymmetricAxis symetryAxis) {
			float oppositeAngle = 0;

			SymmetricAxis symetricAxis = symetryAxis;
			switch (symetricAxis) {
				case SymmetricAxis.HorizontalAxis:
					// Mirroring across the horizontal axis negates the angle, so 30 becomes 330
					// once it is reduced. Mirroring across the vertical axis gives 180 minus the
					// angle, so 30 becomes 150.
					oppositeAngle = -angle;
					break;
				case SymmetricAxis.VerticalAxis:
					oppositeAngle = -angle + 180;
					break;
				default:
					throw (new InvalidEnumArgumentException());
			}

			return ReduceAngle(oppositeAngle);
		}

		/// <summary>
		/// Swaps the two values.
		/// </summary>
		/// <param name="value1">The value 1.</param>
		/// <param name="value2">The value 2.</param>
		public static void Swap(ref float value1, ref float value2) {
			float temp = value1;
			value1 = value2;
			value2 = temp;
		}

		
		/// <summary>
		/// Swaps the two values.
		/// </summary>
		/// <param name="value1">The value 1.</param>
		/// <param name="value2">The value 2.</param>
		public static void Swap(ref double value1, ref double value2) {
			double temp = value1;
			value1 = value2;
			value2 = temp;
		}

		/// <summary>
		/// Swaps the two values of any type.
		/// </summary>
		/// <param name="value1">The value 1.</param>
		/// <param name="value2">The value 2.</param>
		public static void Swap<T>(ref T value1, ref T value2) {
			T temp = value1;
			value1 = value2;
			value2 = temp;
		}

		/// <summary>
		/// Creates the caption font of the gauge.
		/// </summary>
		public static Font CreateCaptionFont() {
			return CreateCaptionFont(8f);
		}

		/// <summary>
		/// Creats the caption font.
		/// </summary>
		/// <param name="size">Size of the font.</param>
		public static Font CreateCaptionFont(float size) {
			return new Font(FontFamily.GenericSansSerif, size, FontStyle.Regular);
		}
		
		/// <summary>
		/// Opens the Web browser at the specified address.
		/// </summary>
		public static void ShowUrl(string url, string pageName) {
			// Any failure, such as having no registered handler for the address, is shown as a
			// warning box instead of being thrown. Because of this, the method must run on a UI
			// thread.
			try {
				Process process = new Process();
				process.StartInfo.FileName = url;
				process.StartInfo.UseShellExecute = true;
				process.Start();
			} catch {
				System.Windows.Forms.MessageBox.Show(string.Format("Error when accessing {0}.", pageName), "WebBrowser Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Notifies of the a change inside a component, so that designers are aware of the change and down-level surfaces can update properly.
		/// </summary>
		/// <param name="component">The component.</param>
		public static void NotifyComponentChange(IComponent component) {
			if (component != null && component.Site != null) {
				IComponentChangeService changeService = (IComponentChangeService)component.Site.GetService(typeof(IComponentChangeService));
				if (changeService != null) {
					IComponent changedComponent = component;
					// The change is raised for the component that owns the site, so the designer
					// records it against that root component and not against a nested object.
					if (component.Site.Component != component) {
						changedComponent = component.Site.Component;
					}
					// Passing null for the member and values reports a general change, which is
					// enough to mark the designer surface dirty.
					changeService.OnComponentChanged(changedComponent, null, null, null);
				}
			}
		}

		/// <summary>
		/// Gets the assembly folders defined on the local machine.
		/// </summary>
		/// <returns>The assembly folders.</returns>
		public static DirectoryInfo[] GetAssemblyFolders() {
			Microsoft.Win32.RegistryKey assemblyFolders = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\.NETFramework\AssemblyFolders");
			ArrayList folders = new ArrayList();

			if (assemblyFolders != null) {				
				string[] assemblyFolderKeys = assemblyFolders.GetSubKeyNames();
				foreach (string assemblyFolderKey in assemblyFolderKeys) {
					Microsoft.Win32.RegistryKey key = assemblyFolders.OpenSubKey(assemblyFolderKey);
					object val = key.GetValue(null);
					// Only subkeys whose default value is a string naming an existing directory
					// are returned. Other subkeys are skipped quietly, and an empty array is
					// returned if the key is missing.
					if (val != null && val is string && Directory.Exists((string)val)) {
						folders.Add(new DirectoryInfo((string)val));
					}
					key.Close();
				}
				assemblyFolders.Close();
			}

			return (DirectoryInfo[])folders.ToArray (typeof(DirectoryInfo));
		}

		/// <summary>
		/// Gets the designer assembly by loading it from its full name.
		/// </summary>
		public static System.Reflection.Assembly GetDesignerAssembly () {
			System.Reflection.Assembly designerAssembly = null;
			try {
				// Any load failure is wrapped so that callers only need to handle
				// InvalidOperationException, and the original error is kept as the inner
				// exception.
				designerAssembly = System.Reflection.Assembly.Load(DesignerAssemblyName);
			} catch (Exception ex) {
				throw new InvalidOperationException("Error when loading the assembly.", ex);
			}

			return designerAssembly;
		}

		private static string PreProcessPropertyName(string propertyName) {
			// Names are compared case-insensitively and without surrounding spaces.
			return propertyName.ToLower().Trim();
		}

		/// <summary>
		/// The first descriptor with a given name wins, later ones are dropped, and the original
		/// order is kept. The comparison is by exact Name, including case.
		/// </summary>
		public static PropertyDescriptorCollection RemoveDuplicateProperties(PropertyDescriptorCollection collection) {
			Hashtable hash = new Hashtable();
			ArrayList values = new ArrayList();
			foreach (PropertyDescriptor prop in collection) {
				string name = prop.Name;
				if (!hash.Contains(name)) {
					hash[name] = prop;
					values.Add(prop);
				}
			}
			return new PropertyDescriptorCollection((PropertyDescriptor[])values.ToArray(typeof(PropertyDescriptor)));
		}

		public static PropertyDescriptorCollection RemoveProperties(PropertyDescriptorCollection collection, StringCollection propertyNames) {
			ArrayList resultCollection = new ArrayList();
			StringCollection preprocessedNames = new StringCollection();

			foreach (string propertyName in propertyNames) {
				preprocessedNames.Add(PreProcessPropertyName(propertyName));
			}

			foreach (PropertyDescriptor descriptor in collection) {
				// Matching is done on DisplayName and not on Name, so a localized display name has
				// to be what is passed in.
				if (!preprocessedNames.Contains(PreProcessPropertyName(descriptor.DisplayName))) {
					resultCollection.Add(descriptor);
				}
			}

			return new PropertyDescriptorCollection((PropertyDescriptor[])resultCollection.ToArray(typeof(PropertyDescriptor)));			
		}

		public static PropertyDescriptorCollection RemoveProperty(PropertyDescriptorCollection collection, string propertyName) {
			StringCollection coll = new StringCollection();
			coll.Add(propertyName);
			return RemoveProperties(collection, coll);
		}

		public static bool IsInnerGaugeType(Type type) {
			// Classification relies only on the type name starting with "Inner".
			return type.Name.StartsWith("Inner");
		}

		private static bool InterfaceFilter(Type typeObj, Object criteriaObj) {
			string str = (string)criteriaObj;
			return ((typeObj.Name == str));
		}

		public static Type[] FindInterfacesWithSameName(Type type, string name) {
			TypeFilter filter = new TypeFilter(InterfaceFilter);
			return type.FindInterfaces(filter, name);
		}
	}




}
