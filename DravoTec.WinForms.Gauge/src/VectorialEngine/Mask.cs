/*
 * Holds per-shape mask settings and groups them for a vectorial image. A Mask carries a type, a
 * visibility flag, an optional color array and an optional alpha. MaskCollection builds one Mask
 * for every shape of the image whose Masks value is nonzero. It stores each Mask in a Hashtable
 * keyed by the shape, together with a sequential index. Callers look masks up by shape or index,
 * and switch visibility for whole groups of types chosen by bit overlap or by exact match.
 */
using System;
using System.Reflection;
using System.Collections;
using System.Drawing.Drawing2D;
using System.Drawing;
using System.Security.Cryptography;

using SysaVo.WinForms.Internal;
using System.Windows.Forms;


namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	internal sealed class Mask : ICloneable
	{
		private MaskTypes		m_type;
		private bool			m_visible = true;
		/// <summary>
		/// Null means no color was assigned; Colors then returns a one-element default array
		/// instead of null.
		/// </summary>
		private Color[]			m_colors = null;

		private byte			m_transparency;
		private bool			m_isTransparencyDefined = false;

		#region Constructors

		public Mask(MaskTypes type)
		{
			m_type = type; 
		}

		#endregion

		#region Object overrides

		public object Clone()
		{
			// MemberwiseClone is a shallow copy, so the clone shares the same colors array
			// instance with this mask.
			return MemberwiseClone();
		}

		public override string ToString()
		{
			return string.Format("{0} ({1})", GetType().Name, Type);
		}
		#endregion

		#region Properties

		public MaskTypes Type
		{
			get
			{
				return m_type;
			}
		}

		public bool Visible
		{
			get
			{
				return m_visible;
			}
			set
			{
				m_visible = value;
			}
		}


		public bool HasNoColor
		{
			get
			{
				return m_colors == null;
			}
		}

		public Color[] Colors
		{
			get
			{
				// With no colors set, a Color mask reports black and any other type reports
				// Color.Empty, always as a new one-element array.
				if (m_colors == null)
					return new Color[1]{(Type == MaskTypes.Color)?Color.Black:Color.Empty};
				else
					return m_colors;
			}

			set 
			{
				// An empty array is rejected so that Color can always read colors[0]; null is
				// allowed and restores the default.
				if (value != null && value.Length == 0)
					throw new ArgumentException("The array should be null or its length should be greater or equal to one.");

				m_colors = value;
			}
		}

		/// <summary>
		/// This is only for masks that are single color.
		/// </summary>
		public Color Color
		{
			get
			{
                Color[] colors = Colors;

                // Only valid for single-color masks; a mask holding two or more colors throws
                // instead of picking one.
                if (colors.Length > 1)
					throw new InvalidOperationException("The color of the requested mask is multi-dimentional.");

				return colors[0];
			}

			set
			{
				Colors = new Color[1]{value}; 
			}
		}

		public bool IsTransparencyDefined
		{
			get
			{
				return m_isTransparencyDefined;
			}
		}

		/// <summary>
		/// Get or set the transparency of a mask. 0 is fully transparent and 255 is opaque.
		/// </summary>
		public byte AlphaTransparency
		{
			get
			{
				return m_transparency;
			}
			set
			{
				// 255 counts as opaque, so it only clears the flag and leaves the stored byte as
				// it was; IsTransparencyDefined then reports false.
				if (value == 255)
				{
					m_isTransparencyDefined = false;
				}
				else
				{
					m_transparency = value;
					m_isTransparencyDefined = true;
				}
			}
		}
		#endregion
	}

	internal sealed class MaskCollection : ICloneable, IEnumerable, IMaskable
	{
		#region Constructors

		public MaskCollection(VectorialImage image)
		{
			m_masks = new Hashtable();
			// Indexes follow the order of image.Shapes and count only masked shapes, so with three
			// masked shapes they are 0, 1 and 2, with no gaps.
			int mapIndex = 0;
			foreach(VectorialShape shape in image.Shapes)
			{
				if (shape.Masks != 0)
				{
					m_masks[shape] = new HashValue(mapIndex, new Mask(shape.Masks));
					mapIndex++;
				}
			}
		}

		private MaskCollection(MaskCollection collection)
		{
			// Hashtable.Clone is shallow, so the copy shares the HashValue objects and their Mask
			// instances; visibility set through either collection shows in both.
			m_masks = (Hashtable)collection.m_masks.Clone();
		}

		#endregion

		#region ICloneable Members

		public object Clone()
		{
			return new MaskCollection(this);
		}

		#endregion

		public int CountMask(MaskTypes maskType)
		{
			int count = 0;
			foreach(DictionaryEntry entry in m_masks)
			{
				HashValue value = (HashValue)entry.Value;
				// Bit overlap: a mask counts if its type shares any flag with maskType, so a
				// combined maskType counts masks of each included type.
				if ((value.Mask.Type & maskType) != 0)
					count++;
			}

			return count;
		}


		#region IEnumerable Members

		public IEnumerator GetEnumerator()
		{
			// Returns a snapshot of the masks in Hashtable order, not in index order.
			ArrayList list = new ArrayList(m_masks.Count);
			foreach(DictionaryEntry entry in m_masks)
			{
				HashValue value = (HashValue)entry.Value;
				list.Add(value.Mask);
			}

			return list.GetEnumerator();
		}

		#endregion

		public void SetXOrVisibility(MaskTypes maskType, bool visibility)
		{
			foreach(DictionaryEntry entry in m_masks)
			{
				HashValue value = (HashValue)entry.Value;
				if ((value.Mask.Type & maskType) != 0)
				{
					value.Mask.Visible = visibility;
				}
				else
				{
					// Masks that share no flag with maskType get the opposite value, so every mask
					// in the collection is changed.
					value.Mask.Visible = !visibility;
				}
			}			
		}

		public Mask[] GetSubset(MaskTypes maskType)
		{
			ArrayList array = new ArrayList();

			foreach(DictionaryEntry entry in m_masks)
			{
				HashValue value = (HashValue)entry.Value;
				if ((value.Mask.Type & maskType) != 0)
				{
					array.Add(value.Mask);
				}
			}

			return (Mask[])array.ToArray(typeof(Mask));
		}

		public void SetExactVisibility(MaskTypes maskType, bool visibility)
		{
			foreach(DictionaryEntry entry in m_masks)
			{
				HashValue value = (HashValue)entry.Value;
				// Exact equality, unlike the bit tests elsewhere; masks of any other type keep
				// their visibility.
				if (value.Mask.Type == maskType)
				{
					value.Mask.Visible = visibility;
				}
			}
		}

		#region Properties

		public Mask this[int index]
		{
			get
			{
				// Linear scan over all entries; an index outside 0..Count-1 matches nothing and
				// throws.
				foreach(DictionaryEntry entry in m_masks)
				{
					HashValue value = (HashValue)entry.Value;
					if (value.Index == index)
						return value.Mask;
				}

				throw new ArgumentException("Index out of range.");
			}
		}

		public Mask this[VectorialShape shape]
		{
			get
			{
				HashValue value = (HashValue)m_masks[shape];
				if (value != null)
					return value.Mask;

				// Shapes with a zero Masks value were never added, so they yield null.
				return null;
			}
		}

		public int Count
		{
			get
			{
				return m_masks.Count;
			}
		}
		#endregion
		#region Members

		Hashtable m_masks;
		#endregion
		#region HashValue

		class HashValue : ICloneable
		{
			public HashValue(int index, Mask mask)
			{
				m_index = index;
				m_mask = mask;
			}

			#region Properties

			public int Index
			{
				get
				{
					return m_index;
				}
			}

			public Mask Mask
			{
				get
				{
					return m_mask;
				}
			}
			#endregion
			#region ICloneable Members

			public object Clone()
			{
				return new HashValue(Index, Mask);
			}

			#endregion
			#region Members

			int m_index;
			Mask m_mask;
			#endregion
		}
		#endregion
	}
}
