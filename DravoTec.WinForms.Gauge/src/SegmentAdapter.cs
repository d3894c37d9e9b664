/*
 * Builds the drawing nodes for segment-style digital displays. SegmentAdapter is bound to one
 * DigitalAppearance. It reports which separators and character sets that appearance's segment
 * style supports. It creates a SegmentCharacterFactory, which loads the style's metadata and
 * cached images once. The factory then turns each character into a GraphicalNode of image leaves,
 * switching segment masks on or off from the appearance's mapping.
 */
using System;

namespace DravoTec.WinForms.Gauge {
	using DravoTec.WinForms.Gauge.Customization;
	using DravoTec.WinForms.Gauge.Tree;
	using DravoTec.WinForms.Gauge.HitDetection;
	using DravoTec.WinForms.Gauge.Primitives;

	internal class SegmentAdapter : IDigitalAdapter {
		private DigitalAppearance m_container;
		public SegmentAdapter(DigitalAppearance container) { m_container = container; }
		public DigitalAppearance Container { get { return m_container; } }
		public IDigitalCharacterFactory CreateFactory() { return new SegmentCharacterFactory(this); }
		public bool IsSeparatorCharacter(char c) {
			((DigitalPanel)m_container.RelatedGauge).Value.GetType();
			return Array.IndexOf(s_supportedSeparatorCharacters, c) > -1;
		}
		/// <summary>
		/// Fourteen-segment styles can draw digits and upper-case letters. Every other mapping can
		/// draw digits only.
		/// </summary>
		public CharacterSets SupportedCharacterSet {
			get {
				MetaDataSegmentCharacter segmentCharacter = (MetaDataSegmentCharacter)ResourceLibrary.Current.GetDigitalCharacter(m_container.DigitalCharacterStyle);

				switch (segmentCharacter.Mapping) {
					case DigitalMappingType.FourteenSegments:
						return CharacterSets.DigitCharacter | CharacterSets.NonDigitUpperCaseCharacter;
					default:
						return CharacterSets.DigitCharacter;
				}
			}
		}

		/// <summary>
		/// The constructor resolves the style metadata and the three cached images once, so each
		/// created character reuses them. Dispose releases only the character dimension object.
		/// </summary>
		class SegmentCharacterFactory : IDigitalCharacterFactory, IDisposable {
			void IDisposable.Dispose() { m_characterDimension.Dispose(); }
			public SegmentCharacterFactory(SegmentAdapter adapter) {
				m_adapter = adapter;
				m_metaData = (MetaDataSegmentCharacter)ResourceLibrary.Current.GetDigitalCharacter(m_adapter.Container.DigitalCharacterStyle);
				m_characterImage = GetNonCompositeImage(m_metaData);
				m_characterDimension = new ImageLeafDimension(m_characterImage);

				MetaDataDecimalDot mddd = ResourceLibrary.Current.GetDecimalDot(m_metaData.DecimalDot);
				m_dotImage = GetNonCompositeImage(mddd);

				MetaDataThousandMarker mdtm = ResourceLibrary.Current.GetThousandMarker(m_metaData.ThousandMarker);
				m_commaImage = GetNonCompositeImage(mdtm);
			}
			CachedImage GetNonCompositeImage(MetaDataNonComposite metaData) {
				return m_adapter.Container.RelatedGauge.Cache[metaData.Image];
			}
			enum SeparatorCharacterPosition { 
				Top,
				Bottom 
			}
			/// <summary>
			/// A Bottom separator is lifted by its scaled below-center height. A Top separator is
			/// placed at the character's height-to-width ratio minus its scaled above-center
			/// height. For example, with a ratio of 2, HeightAboveCenter 0.5 and DotSize 0.2, the
			/// offset is 2 - 0.1 = 1.9.
			/// </summary>
			void AddSeparator(ImageLeaf leaf, GraphicalNode node, SeparatorCharacterPosition position) {
				leaf.Size = m_metaData.DotSize;				

				if (position == SeparatorCharacterPosition.Bottom) {
					leaf.Offset = new System.Drawing.PointF(0, leaf.Dimension.HeightBelowCenter * leaf.Size);
				} else {
					leaf.Offset = new System.Drawing.PointF(0, HeightByWidthRatio - leaf.Dimension.HeightAboveCenter * leaf.Size);
				}

				node.Items.Add(leaf);
			}
			public DravoTec.WinForms.Gauge.Tree.GraphicalNode CreateCharacterSeparator(char c) {
				DigitalAppearance ap = m_adapter.Container;				
				GraphicalNode result = new GraphicalNode();

				// A colon stacks two dot images. The second dot sits ColonDotVerticalSpace further
				// along than the first.
				if (c == ':') {
					ImageLeaf topDot = new ImageLeaf(ap, ap, m_dotImage);
					ImageLeaf bottomDot = new ImageLeaf(ap, ap, m_dotImage);
					topDot.Offset = new System.Drawing.PointF(0, m_metaData.ColonDotVerticalOffset);
					bottomDot.Offset = new System.Drawing.PointF(0, m_metaData.ColonDotVerticalOffset + m_metaData.ColonDotVerticalSpace);
					topDot.Size = bottomDot.Size = m_metaData.DotSize;
					result.Items.Add(topDot);
					result.Items.Add(bottomDot);
				} else if (c == '.') {
					ImageLeaf dot = new ImageLeaf(ap, ap, m_dotImage);
					AddSeparator(dot, result, SeparatorCharacterPosition.Bottom);
				} else { // ','
					ImageLeaf comma = new ImageLeaf(ap, ap, m_commaImage);
					AddSeparator(comma, result, AssemblySettings.Current.ThousandMarkerAtTop ? SeparatorCharacterPosition.Top : SeparatorCharacterPosition.Bottom);
				}

				return result;
			}

			public DravoTec.WinForms.Gauge.Tree.GraphicalNode CreateCharacter(char c) {
				DigitalAppearance ap = m_adapter.Container;				
				GraphicalNode result = new GraphicalNode();
				ImageLeaf leaf = new ImageLeaf(ap, ap, m_characterImage);								
				int maskIndex = 0;
				// Mapping yields one flag per segment for this character. Flag n drives mask n of
				// the character image, so the array order must match the image's mask order.
				bool[] segmentsByCharacter = m_adapter.Container.Mapping[c];

				foreach (bool b in segmentsByCharacter) {
					VectorialEngine.Mask mask = leaf.Masks[maskIndex];
					
					if (!b) {
						// An unlit segment stays faintly visible when OffDigitTransparency is
						// nonzero. Otherwise it is hidden.
						if (ap.OffDigitTransparency != 0) {
							mask.Visible = true;
							mask.AlphaTransparency = ap.OffDigitTransparency;
						} else
							mask.Visible = false;
					} else
						mask.Visible = true;

					maskIndex ++;
				}

				// Scales the image so its width becomes one unit. For example, a RelativeWidth of
				// 0.5 gives Size 2, and the offsets are scaled by the same factor.
				leaf.Size = 1 / m_characterDimension.RelativeWidth;
				leaf.Offset = new System.Drawing.PointF(m_characterDimension.WidthLeftToCenter * leaf.Size, m_characterDimension.HeightBelowCenter * leaf.Size);
				result.Items.Add(leaf);
				return result;
			}

			private DravoTec.WinForms.Gauge.Tree.CachedImage m_characterImage;
			private DravoTec.WinForms.Gauge.Tree.CachedImage m_dotImage;
			private DravoTec.WinForms.Gauge.Tree.CachedImage m_commaImage;
			private readonly DravoTec.WinForms.Gauge.Tree.ImageLeafDimension m_characterDimension;
			private readonly DravoTec.WinForms.Gauge.Customization.MetaDataSegmentCharacter m_metaData;
			private SegmentAdapter m_adapter;			
			/// <summary>
			/// Height expressed in character widths. For example, RelativeHeight 1.6 over
			/// RelativeWidth 0.8 gives 2.
			/// </summary>
			public float HeightByWidthRatio { get { return m_characterDimension.RelativeHeight / m_characterDimension.RelativeWidth; } }
		}

		private static readonly char[] s_supportedSeparatorCharacters = new char[]{':', ',', '.'};
	}
}
