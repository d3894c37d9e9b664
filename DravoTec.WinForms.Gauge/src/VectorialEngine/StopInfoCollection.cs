/*
 * A typed list of gradient stops that builds a GDI+ ColorBlend for a shape. The public
 * CreateColorBlend may first remap stop colors through a mask, then the static overload pads the
 * stops to span 0 to 1 and converts each stop's color with AdjustColor for that shape.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	using System;
	using System.Collections;
	using System.Drawing;
	using System.Drawing.Drawing2D;

	class StopInfoCollection : CollectionBase
	{
		public StopInfoCollection() 
		{
		}

		public StopInfo this[int index]
		{
			get { return (StopInfo) List[index]; }
		}

		public int Add(StopInfo stopInfo)
		{
			return List.Add(stopInfo);
		}

		/// <summary>
		/// Both ends use the list indexer, which throws on an empty collection, so building a blend
		/// needs at least one stop.
		/// </summary>
		public StopInfo FirstStopInfo
		{
			get { return this[0];  }
		}

		public StopInfo LastStopInfo
		{
			get { return this[Count - 1];  }
		}
        
		// Meanings: "transparency" is the "natural" engine transparency, inverse of opacity
		static ColorBlend CreateColorBlend(VectorialShape shape, StopInfoCollection collection)
		{
			// GDI+ interpolation colors need positions that start at 0 and end at 1, so missing
			// ends are padded with copies of the nearest stop. Example: red at 0.2 and blue at 0.8
			// become positions 0, 0.2, 0.8, 1 with red, red, blue, blue.
			ArrayList stopInfos = new ArrayList();

			// Adjust first offset
			if (collection.FirstStopInfo.Offset != 0)
			{
				StopInfo newFirst = new StopInfo(0, collection.FirstStopInfo.Color, collection.FirstStopInfo.Opacity);
				stopInfos.Add(newFirst);
			}

			// Copy the other
			foreach (StopInfo stop in collection)
				stopInfos.Add(stop);

			// Adjust last offset
			if (collection.LastStopInfo.Offset != 1.0f)
			{
				StopInfo newLast = new StopInfo(1.0f, collection.LastStopInfo.Color, collection.LastStopInfo.Opacity);
				stopInfos.Add(newLast);
			}
            	
			Color[] colors = new Color[stopInfos.Count];
			float[] positions = new float[stopInfos.Count];
			int counter = 0;

			foreach (StopInfo stop in stopInfos)
			{
				colors[counter] = stop.AdjustColor(shape);
				positions[counter] = stop.Offset;
				counter++;
			}

			// The assigned arrays replace those allocated by the constructor, so the blend ends up
			// with one entry per padded stop.
			ColorBlend blend = new ColorBlend(collection.Count);
			blend.Positions = positions;
			blend.Colors = colors;

			return blend;
		}

		/// <summary>
		/// With no mask the stops are used as they are and transparency is not used. With a mask,
		/// each stop keeps its offset, takes a mask color chosen by its color's index, and gets an
		/// opacity built from transparency instead of its own.
		/// </summary>
		public ColorBlend CreateColorBlend(VectorialShape shape, byte transparency, Mask mask)
		{
			StopInfoCollection collection;
			if (mask == null)
				collection = this;
			else
			{
				Hashtable hashtable = new Hashtable();

				// Create the foundamental colors
				int index = 0;
				// Each distinct stop color gets an index in order of first appearance; for stops
				// red, blue, red the indexes are 0, 1, 0.
				foreach (StopInfo stop in this)
				{
					if (!hashtable.Contains(stop.Color))
					{
						hashtable[stop.Color] = index;
						index++;
					}
				}

				VectorialOpacity opacity = VectorialOpacity.FromByteTransparency(transparency);
				collection = new StopInfoCollection();
				
				// Create the new collection StopInfos
				foreach (StopInfo stop in this)
				{
					int maskColorIndex = (int) hashtable[stop.Color];
					
					// A color whose index is past the end of the mask's colors keeps its own
					// color; with a two-color mask [A, B], red, blue, red become A, B, A.
					Color color = (maskColorIndex < mask.Colors.Length) ?
						mask.Colors[maskColorIndex] :
						stop.Color;

					StopInfo newStop = new StopInfo(stop.Offset, color, opacity);
					collection.Add(newStop);
				}
			}

			return CreateColorBlend(shape, collection);
		}
	}
}
