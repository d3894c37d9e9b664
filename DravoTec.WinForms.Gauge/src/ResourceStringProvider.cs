/*
 * Lazily creates a single process-wide provider that reads strings from the "GfxStrings" resource
 * set through a ResourceManager and can fill them with arguments. Current runs the initialization
 * on every read, so callers need no separate setup call.
 */
using System.Resources;
using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge
{
	internal class ResourceStringProvider
	{
		static ResourceStringProvider s_current = null;
		static bool s_initialized = false;
		static object s_lock = new object();

		/// <summary>
		/// Double-checked locking builds the instance once. If the constructor throws, the
		/// exception is swallowed, s_initialized stays false and Current returns null, and a later
		/// call tries again.
		/// </summary>
		internal static void Initialize()
		{
			if (!s_initialized)
			{
				lock(s_lock)
				{
					if(!s_initialized)
					{
						try
						{
							s_current = new ResourceStringProvider();
							s_initialized = true;
						}
						catch
						{
						}
					}
				}
			}
		}

		readonly ResourceManager m_manager;
		
		public static ResourceStringProvider Current
		{
			get 
			{
				Initialize();
				return s_current;
			}
		}

		private ResourceStringProvider()
		{
			m_manager = ShareUtils.CreateResourceManager("GfxStrings");
		}

		public string this[string key]
		{
			get
			{
				return m_manager.GetString(key);
			}
		}

		/// <summary>
		/// The resource text for the key is the composite format string, and values fill its
		/// placeholders as in string.Format.
		/// </summary>
		public string Format(string key, params object[] values)
		{
			return string.Format(this[key], values);
		}
	}
}
