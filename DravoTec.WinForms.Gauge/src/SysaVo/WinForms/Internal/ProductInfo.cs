/*
 * Holds the product's name and version, and resolves where resources are loaded from.
 */
using System;
using System.Windows.Forms;
using System.IO;

namespace SysaVo.WinForms.Internal { 
	class ProductInfo : ProductInfoBase<ProductInfo> { 
		#region constructor

		public ProductInfo() {
            Version = "8.0";
            Name = "DravoTec for .NET";
		}
		#endregion

		public string ResourcePath {
			get {
				// The path is resolved only once and then cached. It prefers an existing
				// configured directory, then the registry's ResourcePathName value, then
				// InstallPath. A null result is resolved again on the next call.
				if (m_resourcePath == null) {
					string resPath = DravoTec.WinForms.Gauge.AssemblySettings.Current.ResourcePath;					

					if (resPath != null && Directory.Exists(resPath))
						m_resourcePath = resPath;
					else {
						IPersistReader reader = ReadInstallRegistryKey(null);						
						reader.Read("ResourcePathName", ref resPath);
						if (string.IsNullOrEmpty(resPath))
							resPath = InstallPath;
						m_resourcePath = resPath;						                        
					}
				}

				return m_resourcePath;
			}
		}        
		private string m_resourcePath;
	}
}
