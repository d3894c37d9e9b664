/*
 * Finds and opens the product configuration, either as an XML file beside the assembly that holds
 * a core public type or as an install registry key. Either way the caller gets a usable
 * IPersistBase: when nothing can be read or started, an empty PersistInit takes its place. Load
 * fills an IPersistable from the XML configuration and then disposes the persist object.
 */
using System;
using System.Globalization;
using System.IO;
using SysaVo.WinForms.Internal;


namespace DravoTec.WinForms.Gauge

{

	internal sealed class ConfigurationLoader

	{

		private static DirectoryInfo GetConfigPath()

		{

			DirectoryInfo configPath = null;

			// configPath is still null here, so this branch always runs. The install path is used
			// only when the assembly's directory is missing.
			if ((configPath == null) || !configPath.Exists)

			{

				FileInfo ti = new FileInfo(ShareUtils.GetACorePublicType().Assembly.Location);

				configPath = ti.Directory;

			}

			if ((configPath == null) || !configPath.Exists)

			{

				configPath = new DirectoryInfo(Singleton<ProductInfo>.Instance.InstallPath);

			}

			if (!configPath.Exists)

			{

				return null;

			}

			return configPath;

		}


		private static FileInfo GetConfigFile(DirectoryInfo configPath, string suffix)

		{

			// The file name is the core type's namespace, then the suffix, then ".config". For
			// example, namespace "A.B" gives "A.B.config", or "A.B.dll.config" with the ".dll"
			// suffix; a null suffix formats as empty.
			return new FileInfo(Path.Combine(configPath.FullName, string.Format("{0}{1}.config", ShareUtils.GetACorePublicType().Namespace, suffix)));

		}

		

		private static FileInfo GetConfigFile()

		{

			DirectoryInfo configPath = GetConfigPath();

			FileInfo configFile = null;

			if (configPath != null)

			{

				configFile = GetConfigFile(configPath, null);

				if (!configFile.Exists)

				{

					configFile = GetConfigFile(configPath, ".dll");

				}

			}

			if (configFile != null)

			{

				if (!configFile.Exists)

				{

                    return null;

				}

				return configFile;

			}

            return null;

		}


		public static IPersistBase LoadXmlConfig(string nodeTag)

		{

			FileInfo productConfigFile = GetConfigFile();

			PersistXmlRead persistRead = null;

			if (productConfigFile != null)

			{

				try

				{

					using (Stream stream = File.Open(productConfigFile.FullName, FileMode.Open, FileAccess.Read))

					{

						persistRead = new PersistXmlRead(stream, CultureInfo.CurrentCulture);

						// A null nodeTag keeps the reader at the root. A missing element is
						// treated the same as having no configuration.
						if ((nodeTag != null) && !persistRead.OpenElement(nodeTag))

						{

							persistRead.Dispose();

							persistRead = null;

						}

					}

				}

				catch

				{

					// Any error while opening or reading discards the partial reader, so defaults
					// are used.
					if (persistRead != null)

					{

						persistRead.Dispose();

						persistRead = null;

					}

				}

			}

			return CreateDefaultPersistBase(persistRead);

		}


		public static IPersistBase LoadRegistryConfig(string nodeTag)

		{

			return CreateDefaultPersistBase(Singleton<ProductInfo>.Instance.ReadInstallRegistryKey(nodeTag));

		}


		private static IPersistBase CreateDefaultPersistBase(IPersistBase persist)

		{

			// A source that exists but fails to Start also falls back to the empty default.
			if ((persist == null) || !persist.Start(null, null))

			{

				persist = new PersistInit(PersistableStyle.Element);

			}

			return persist;

		}


		public void Load(IPersistable persistable, string nodeTag)

		{

			IPersistBase persist = LoadXmlConfig(nodeTag);

			persistable.Load(persist as IPersistReader);

			persist.Dispose();

		}

	}

}
