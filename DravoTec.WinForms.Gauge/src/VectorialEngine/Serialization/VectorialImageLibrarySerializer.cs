/*
 * Converts a folder tree of SVG files into serialized vectorial images and checks each round trip.
 * Serialize() creates one SerializationSession holding a VectorialImageSerializer and walks the
 * input folder depth-first. For each svg it loads a VectorialImageState, writes it to the output
 * folder under the extension chosen by the formatting, reads it back, and can render bitmaps of
 * the image before and after. The session collects the processed files and three stopwatches, and
 * their totals go to Trace at the end. SaveImage offers the same SVG-to-bitmap rendering for a
 * single file.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Collections;
using System.Reflection;
using System.IO;
using System.Resources;
using System.Text;
using System.Diagnostics;

using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Serialization
{
	[Obfuscation(Exclude=true)]
	internal class VectorialImageLibrarySerializer
	{
		#region fields
		private bool m_generateBitmap;
		private VectorialImageSerializationType m_formatting;
		private string m_inputPath;
		private string m_outputPath;
		private string m_bitmapPath;
		#endregion fields
		#region constructors
		public VectorialImageLibrarySerializer(string inputPath, string outputPath,
		VectorialImageSerializationType formatting, bool generateBitmap)
		{
			m_inputPath = inputPath;
			m_outputPath = outputPath;
			m_formatting = formatting;
			m_generateBitmap = generateBitmap;
			// m_bitmapPath is still null here, so the BitmapPath getter creates outputPath\bitmap
			// and the recursive delete always finds that folder and removes its contents. The next
			// read of BitmapPath recreates it empty.
			Directory.Delete(BitmapPath, true);
		}
		#endregion constructors
		#region private classes
		/// <summary>
		/// This class contains data for the serialization of one file
		/// </summary>
		private class SerializationSession
		{
			

			#region fields
			/// <summary>
			/// The two lists run in parallel: entry i of m_serializedFiles is the output of entry i
			/// of m_svgFiles, because AddFiles appends to both.
			/// </summary>
			ArrayList m_serializedFiles;
			ArrayList m_svgFiles;
			VectorialImageSerializer m_serializer;
			/// <summary>
			/// The watches are started and stopped around every file and never reset, so they hold
			/// totals for the whole session.
			/// </summary>
			private Stopwatch m_svgLoadingWatch;
			private Stopwatch m_svgSerializationWatch;
			private Stopwatch m_svgDeserializationWatch;
			#endregion fields
			#region constructors
			public SerializationSession(VectorialImageSerializer serializer)
			{
				m_serializer = serializer;
				m_serializedFiles = new ArrayList();
				m_svgFiles = new ArrayList();
			
				m_svgLoadingWatch = new Stopwatch();
				m_svgSerializationWatch = new Stopwatch();
				m_svgDeserializationWatch = new Stopwatch();
			}
			#endregion constructors
			#region public methods
			public void AddFiles(FileInfo svgFile, FileInfo serializedFile)
			{
				// For example, a\gauge.svg and b\gauge.svg both map to <output>\gauge.dat, so the
				// second one triggers the exception. The comparison of full paths is ordinal and
				// case-sensitive.
				foreach (FileInfo fi in m_serializedFiles)
				{
					if (fi.FullName == serializedFile.FullName)
						throw new InvalidOperationException("There is a risk that a serialized file has overritten another serialized file of the same session." +
							"This can happen because the svg files are stored in different folders as opposed to the serialized files." +
						"SvgFile:" + svgFile.FullName + "SerializedFile:" + serializedFile.FullName);
				}
				m_serializedFiles.Add(serializedFile);
				m_svgFiles.Add(svgFile);
			}
			#endregion public methods
			#region public properties
			public Stopwatch SvgLoadingWatch
			{
				get { return m_svgLoadingWatch; }
			}
			public Stopwatch SvgSerializationWatch
			{
				get { return m_svgSerializationWatch; }
			}
			public Stopwatch SvgDeserializationWatch
			{
				get { return m_svgDeserializationWatch; }
			}

			public VectorialImageSerializer Serializer
			{
				get { return m_serializer; }
			}
			/// <summary>
			/// Sums FileInfo.Length over the list; an empty session gives 0.
			/// </summary>
			static private long GetTotalSize(ArrayList files)
			{
				long size = 0;
				foreach (FileInfo fi in files)
				{
					size += fi.Length;
				}
				return size;
			}
			public long SvgFilesSize
			{
				get { return GetTotalSize(m_svgFiles); }
			}
			public long SerializedFilesSize
			{
				get { return GetTotalSize(m_serializedFiles); }
			}

			public string DisplayInformation()
			{
				StringBuilder sb = new StringBuilder();
				// The count comes from m_svgFiles, which always has the same length as
				// m_serializedFiles.
				sb.Append("Number of serialized files: " + m_svgFiles.Count);
				sb.Append(Environment.NewLine);
				sb.Append("Total size of svgs: " + SvgFilesSize);
				sb.Append(Environment.NewLine);
				sb.Append("Total size of serialized files: " + SerializedFilesSize);
				sb.Append(Environment.NewLine);
				sb.Append("Time to load svgs: " + SvgLoadingWatch.ElapsedMilliseconds + "ms");
				sb.Append(Environment.NewLine);
				sb.Append("Time to serialize svgs: " + SvgSerializationWatch.ElapsedMilliseconds + "ms");
				sb.Append(Environment.NewLine);
				sb.Append("Time to deserialize svgs: " + SvgDeserializationWatch.ElapsedMilliseconds + "ms");
				sb.Append(Environment.NewLine);
				return sb.ToString();
			}
			#endregion public properties
		}
		#endregion private classes
		#region public methods
		/// <summary>
		/// Saves a svg image into a bitmap.
		/// </summary>
		/// <param name="svgFile"></param>
		/// <param name="bitmapFile"></param>
		/// <param name="format"></param>
		public static void SaveImage(FileInfo svgFile, FileInfo bitmapFile, ImageFormat format)
		{
			// The state is disposed only after SaveBitmap, because the rendering needs it.
			using (VectorialImageState imageState = new VectorialImageState())
			{
				using(StreamReader sr = svgFile.OpenText())
				{
					imageState.Load(sr);
				}
				SaveBitmap(imageState, bitmapFile, format);
			}
		}


		private static void SaveBitmap(VectorialImageState imageState, FileInfo fi, ImageFormat format)
		{
			
			//draw the image
			using (VectorialImage vi = imageState.Create(true))
			{
		
				SizeF size = vi.Size;
				// Both sides round up so no fractional edge is cut off: a 10.2 x 5 image gives an
				// 11 x 5 bitmap. A zero width or height makes the Bitmap constructor throw
				// ArgumentException.
				using (Bitmap bitmap = new Bitmap((int)Math.Ceiling(size.Width), (int)Math.Ceiling(vi.Size.Height)))
				{
					{
						using (Graphics g = Graphics.FromImage(bitmap))
						{
							//fill the background
							IGraphicsEx gEx = new GraphicsEx(g);
							gEx.Smooth = SmoothFlags.GraphicsSmooth | SmoothFlags.TextSmooth;
							gEx.Graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
							// A new bitmap starts fully transparent. Filling it white first gives
							// the image an opaque backdrop before vi.Draw paints over it.
							gEx.PaintRectangle(Brushes.White, null,0, 0, bitmap.Width, bitmap.Height);
							vi.Draw(gEx, null);
							// FileMode.Create overwrites an existing file of the same name.
							using (FileStream fst = fi.Open(FileMode.Create, FileAccess.Write))
							{
								bitmap.Save(fst, format);
							}
						}
					}
				}
			}
		}
		#endregion public methods

		#region public properties

		public string BitmapPath
		{
			get 
			{
				string temp;
				// A path set through the setter takes precedence over outputPath\bitmap. Either
				// way the folder is created on every read, so callers can write into it straight
				// away.
				if(m_bitmapPath == null)
					temp = Path.Combine(m_outputPath, "bitmap");
				else
					temp = m_bitmapPath;
				Directory.CreateDirectory(temp);
				return temp;
			}
			set
			{
				m_bitmapPath = value;
			}
		}

		public string Extension
		{
			get
			{
				// Any formatting other than Xml maps to ".dat".
				if(m_formatting == VectorialImageSerializationType.Xml)
				{
					return ".xml";
				}
				else
				{
					return ".dat";
				}
			}
		}
		#endregion public properties
		#region private methods
		private void Serialize(SerializationSession session, FileInfo svgFile)
		{
			
			Trace.WriteLine(string.Format("Serialization of {0}...", svgFile.FullName));
			
			// Replace removes every occurrence of the extension text, not just the suffix.
			// "gauge.svg" gives "gauge", while "my.svg.chart.svg" gives "my.chart".
			string filenameShort = svgFile.Name.Replace(svgFile.Extension, "");
			FileInfo fi = new FileInfo(Path.Combine(m_outputPath,filenameShort + this.Extension));
			using (VectorialImageState imageState = new VectorialImageState())
			{
				using (StreamReader sr = svgFile.OpenText())
				{
					// Only the Load call is timed; opening the file happens outside the watch.
					session.SvgLoadingWatch.Start();
					imageState.Load(sr);
					session.SvgLoadingWatch.Stop();

					Trace.WriteLine(string.Format("{0} was loaded.", svgFile.FullName));
				}
				
				using (FileStream fs = fi.Open(FileMode.Create, FileAccess.Write))
				{
					session.SvgSerializationWatch.Start();
					session.Serializer.Serialize(imageState, fs);
					session.SvgSerializationWatch.Stop();
					Trace.WriteLine(string.Format("{0} was serialized.", svgFile.FullName));
				}
				// The _before bitmap is drawn from the state that was just serialized and the
				// _after bitmap from the deserialized one, so comparing the two shows what the
				// round trip changed.
				if (m_generateBitmap)
				{
					
					SaveBitmap(imageState, new FileInfo(Path.Combine(BitmapPath
						, filenameShort + "_before.bmp")), ImageFormat.Bmp);
					Trace.WriteLine(string.Format("{0} was exported to bitmap.", svgFile.FullName));
				}
			}
			// Reading the file back from disk, instead of reusing imageState, runs Deserialize on
			// exactly the bytes that were written.
			using (FileStream fs = fi.OpenRead())
			{
				session.SvgDeserializationWatch.Start();
				VectorialImageState imageState = session.Serializer.Deserialize(fs);
				session.SvgDeserializationWatch.Stop();
				Trace.WriteLine(string.Format("{0} was deserialized.", svgFile.FullName));
				if (m_generateBitmap)
				{
					SaveBitmap(imageState, new FileInfo(Path.Combine(BitmapPath, 
						filenameShort + "_after.bmp")), ImageFormat.Bmp);
					Trace.WriteLine(string.Format("{0} was exported to bitmap.", svgFile.FullName));
				}
				imageState.Dispose();
			}
			// The pair is recorded only after the whole round trip succeeds. An exception earlier
			// skips this line and propagates out of Serialize().
			session.AddFiles(svgFile, fi);

		}

		private void Serialize(SerializationSession session, DirectoryInfo rootDi)
		{

			// The svg files of a folder are processed before any of its subfolders, and each
			// subfolder is handled recursively in the same way.
			FileInfo[] fis = rootDi.GetFiles("*.svg");
			foreach (FileInfo fi in fis)
			{
				Serialize(session, fi);
			}
			DirectoryInfo[] dis = rootDi.GetDirectories();
			foreach (DirectoryInfo di in dis)
			{
				Serialize(session, di);
			}
		}

		public void Serialize()
		{
			try
			{
				// Each call gets a new session, so the sizes and timings reported cover only this
				// run.
				SerializationSession session = new SerializationSession(
					new VectorialImageSerializer(m_formatting));
				Serialize(session, new DirectoryInfo(m_inputPath));
				Trace.WriteLine(session.DisplayInformation());
			}
			catch (Exception ex)
			{
				// The exception is written to Trace and then rethrown to the caller.
				Trace.WriteLine("Unhandled exception.");
				Trace.WriteLine(ex.ToString());
				throw ex;
			}
		}
		#endregion private methods
	}
}
