/*
 * Creates borderless rendering systems whose initial transform is the inverted matrix scaled
 * uniformly by the context width. One user unit therefore spans the full width: a 300-pixel-wide
 * context gets a scale of 300.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge
{
	internal class DefaultRenderingSystemFactory: IRenderingSystemFactory
	{
		private class DefaultRenderingSystem: BaseRenderingSystem
		{
			public DefaultRenderingSystem( ISizeLink contextSize ): base( contextSize, null )
			{
			}

			public override Matrix CreateInitialTransform( Size size )
			{
				Matrix m = new Matrix();
				m.Reset();

				// Multiplying the identity by the inverted matrix leaves m equal to it. The
				// temporary is disposed right away.
				using ( Matrix initializer = ShareUtils.CreateInvertedMatrix() )
				{
					m.Multiply( initializer );
				}
				float scale = size.Width;
				m.Scale( scale, scale );
				return m;
			}

		}

		#region IRenderingSystemFactory Members

		public IRenderingSystem CreateRenderingSystem( ISizeLink contextSize )
		{
			return new DefaultRenderingSystem( contextSize );
		}

		#endregion
	}
}
