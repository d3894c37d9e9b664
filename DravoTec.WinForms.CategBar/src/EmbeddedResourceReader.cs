/*
 * Reads bitmaps and base64-encoded binary records from a resource set, either a resources file
 * opened by name or resources embedded in the executing assembly. HasEntry decodes one record into
 * a reader that GetCount and GetDescription then read from in stream order, so it must succeed
 * before those calls; Refresh and Dispose close that reader.
 */
using System;
using System.IO;
using System.Resources;
using System.Reflection;
using System.Drawing.Text;
using System.Drawing.Imaging;

namespace DravoTec.WinForms.CategBar
{
	using System.Drawing;

	internal sealed class EmbeddedResourceReader : IBitmapCatalog
	{
		private BinaryReader file;
		private ResourceManager manager;
		private ResourceSet set;
		private byte[] buffer;
		private string rootNamespace;

		public EmbeddedResourceReader(string rootNamespace, string file)
		{
			this.rootNamespace = rootNamespace;
			// With no namespace, file is opened as a resources file by name instead of being
			// looked up in the assembly.
			if (this.rootNamespace == null)
			{
				this.set = new ResourceSet(file);
				return;
			}

			manager = GetResourceManager(rootNamespace + file);
			// Uses the invariant culture, creating the set if needed and falling back to parent
			// cultures.
			set = manager.GetResourceSet(System.Globalization.CultureInfo.InvariantCulture, true, true);
		}

		private static string GetResourceName(string file)
		{
			ItemStates type = default(ItemStates);
			// The base name is the namespace of ItemStates, a dot, then rootNamespace and file
			// joined directly.
			return type.GetType().Namespace + "." + file;
		}

		private static ResourceManager GetResourceManager(string file)
		{
			return new ResourceManager(GetResourceName(file), Assembly.GetExecutingAssembly());
		}
		
		#region IBitmapCatalog implementation

		// Load as Bitmap
		Bitmap IBitmapCatalog.GetBitmap(string name)
		{
			return (Bitmap) set.GetObject(name, true);
		}

		int IBitmapCatalog.GetCount()
		{
			return file.ReadInt16();
		}

		string IBitmapCatalog.GetDescription()
		{
			return file.ReadString();
		}

		// Load data as Stream
		bool IBitmapCatalog.HasEntry(string name)
		{
			// Lookup ignores case; a missing name gives null and returns false, leaving any
			// earlier reader in place.
			string data = (string) set.GetObject(name, true);

			if (data == null)
			{
				return false;
			}

			buffer = Convert.FromBase64String(data);

			MemoryStream memStream = new MemoryStream(buffer, false);
			file = new BinaryReader(memStream);

			return true;
		}
		
		void IBitmapCatalog.Refresh()
		{
			this.CloseObject();
		}

		#endregion
		
		private void CloseObject()
		{
			if (file != null)
			{
				file.Close();
				file = null;
			}
		}

		#region IDisposable Members

		public void Dispose()
		{
			this.CloseObject();
			manager = null;

			if (set != null)
			{
				set.Dispose();
				set = null;
			}
		}

		#endregion

	}
}
