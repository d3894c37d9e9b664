using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;

namespace SysaVo.WinForms.Internal
{
	/// <summary>
	/// One shared instance of T, created on first use. T needs a public parameterless constructor.
	/// </summary>
	public static class Singleton<T> where T : new()
	{
		private static readonly object locker = new object();
		private static T instance;
		private static bool created;

		public static T Instance
		{
			get
			{
				// Checked and created under one lock, so two threads never build two instances.
				lock (locker)
				{
					if (!created)
					{
						instance = new T();
						created = true;
					}
					return instance;
				}
			}
		}
	}

	/// <summary>
	/// What a product tells about itself: its name, version and where it is installed.
	/// </summary>
	public interface IProductInfo
	{
		string Name { get; }
		string Version { get; }
		string InstallPath { get; }
		string GetAssemblyPath(string fileName, bool useInstallPath);
	}

	/// <summary>
	/// Product information of the product whose information class is T. The derived class sets
	/// <see cref="Name"/> and <see cref="Version"/>; the install key of the product in the registry is
	/// <c>Software\SysaVo, Inc.\&lt;Name&gt;\&lt;Version&gt;</c> under the local machine.
	/// </summary>
	public abstract class ProductInfoBase<T> : IProductInfo where T : ProductInfoBase<T>, new()
	{
		private const string CompanyRegistryKeyName = @"Software\SysaVo, Inc.";

		private string m_installPath;

		public string Name { get; protected set; }

		public string Version { get; protected set; }

		/// <summary>
		/// The folder of the product: the InstallPath value of the install key, or the folder of the
		/// assembly that holds T when the key gives none. Worked out once.
		/// </summary>
		public string InstallPath
		{
			get
			{
				if (m_installPath == null)
				{
					string path = null;
					IPersistReader reader = ReadInstallRegistryKey(null);
					reader.Read("InstallPath", ref path);
					reader.Dispose();
					if (string.IsNullOrEmpty(path))
						path = Path.GetDirectoryName(typeof(T).Assembly.Location);
					m_installPath = path;
				}
				return m_installPath;
			}
		}

		/// <summary>
		/// Returns the full name of <paramref name="fileName"/> in the folder of the assembly that holds T,
		/// or in <see cref="InstallPath"/> when <paramref name="useInstallPath"/> is set.
		/// </summary>
		public string GetAssemblyPath(string fileName, bool useInstallPath)
		{
			string folder = useInstallPath ? InstallPath : Path.GetDirectoryName(typeof(T).Assembly.Location);
			return Path.Combine(folder, fileName);
		}

		/// <summary>
		/// Opens the install key of the product, or its subkey <paramref name="nodeTag"/>, for reading. The
		/// reader is started. When the key does not exist the reader reads nothing.
		/// </summary>
		[CLSCompliant(false)]
		public IPersistReader ReadInstallRegistryKey(string nodeTag)
		{
			string keyName = CompanyRegistryKeyName + @"\" + Name + @"\" + Version;
			if (!string.IsNullOrEmpty(nodeTag))
				keyName += @"\" + nodeTag;

			PersistRegistryRead registryReader = new PersistRegistryRead(Registry.LocalMachine, keyName);
			if (registryReader.Start(null, null))
				return registryReader;

			return new PersistInit(PersistableStyle.Element);
		}
	}

	/// <summary>
	/// The licence of a component as seen by its designer services.
	/// </summary>
	public interface ILicense
	{
		bool Expires { get; }
		bool Expired { get; }
		int DaysRemaining { get; }
		DateTime ActivationDate { get; }
		string Serial { get; }
		string Message { get; }
		string GetExtraValue(string key);
		int GetRenderingErrorCode();
		void ReadStream(Stream stream);
		void ReadString(string s);
	}

	/// <summary>
	/// Resources of the user interface parts of the library.
	/// </summary>
	public static class UIResourceProvider
	{
	}
}
