/*
 * Draws characters for styles whose mapping type is Led, as a 5 by 7 grid of image leaves, one per
 * LED. The adapter hands out a character factory, which builds one image leaf factory for lit LEDs
 * at full alpha and one for unlit LEDs at the container's OffDigitTransparency. CreateCharacter
 * reads the character's 35 on/off flags from the container's mapping, picks the matching leaf
 * factory per LED, and places each leaf on a grid pulled in toward its center.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge
{
  using ImageLeaf = Tree.ImageLeaf;

  class LedAdapter : IDigitalAdapter
  {
    private DigitalAppearance m_container;

    public LedAdapter(DigitalAppearance container)
    {
      m_container = container;
    }

    public DigitalAppearance Container
    {
      get
      {
        return m_container;
      }
    }
    #region IDigitalAdapter Members

    /// <summary>
    /// The LED grid reports that it can show all character sets.
    /// </summary>
    public CharacterSets SupportedCharacterSet
    {
      get { return CharacterSets.All; }
    }

    /// <summary>
    /// A new factory is built on every call, so it picks up the current style image and
    /// OffDigitTransparency.
    /// </summary>
    public IDigitalCharacterFactory CreateFactory()
    {
      return new LedCharacterFactory(this);
    }

    /// <summary>
    /// No character is a separator here, so rootNode_Update never calls CreateCharacterSeparator on
    /// this factory.
    /// </summary>
    public bool IsSeparatorCharacter(char c)
    {
      return false;
    }

    #endregion

    #region Nested type: LedCharacterFactory

    class LedCharacterFactory : IDigitalCharacterFactory, IDisposable
    {
      const int xsize = 5;
      const int ysize = 7;
      readonly LedLeafFactory m_onLedFactory;
      readonly LedLeafFactory m_offLedFactory;
      readonly LedAdapter m_adapter;

      public LedCharacterFactory(LedAdapter adapter)
      {
        m_adapter = adapter;
        // Both leaf factories share the cached image of the current style.
        var metaDataLedCharacter = ResourceLibrary.Current.GetDigitalCharacter(adapter.Container.DigitalCharacterStyle);
        var image = m_adapter.Container.RelatedGauge.Cache[metaDataLedCharacter.Image];
        m_onLedFactory = new LedLeafFactory(image, adapter.Container, 255);
        m_offLedFactory = new LedLeafFactory(image, adapter.Container, adapter.Container.OffDigitTransparency);
      }

      void IDisposable.Dispose()
      {
        m_offLedFactory.Dispose();
        m_onLedFactory.Dispose();
      }

      public GraphicalNode CreateCharacterSeparator(char c)
      {
        throw new NotSupportedException();
      }

      public DigitalAppearance Container
      {
        get
        {
          return m_adapter.Container;
        }
      }

      /// <summary>
      /// The flags are read row by row from y = 0, and within each row from x = 4 down to 0, so
      /// flag index = y * 5 + (4 - x).
      /// </summary>
      public GraphicalNode CreateCharacter(char c)
      {
        GraphicalNode root = new GraphicalNode();
        GraphicalNode characterFactory = new GraphicalNode();

        root.Items.Add(characterFactory);
        bool[] characterMapping = m_adapter.Container.Mapping[c];
        const float ledDistance = .25f;
        float startY = ((ysize - 1) * ledDistance);

        int index = 0;
        for (int y = 0; y < ysize; y++)
        {
          for (int x = xsize - 1; x >= 0; x--)
          {
            LedLeafFactory leafFactory = null;
            // Unlit LEDs get a node only when OffDigitTransparency is not zero; the index still
            // advances for skipped LEDs.
            if ((!characterMapping[index]) && (Container.OffDigitTransparency != 0))
              leafFactory = m_offLedFactory;
            else if (characterMapping[index])
              leafFactory = m_onLedFactory;
            if (leafFactory != null)
            {
              GraphicalNode subNode = new GraphicalNode();
              ImageLeaf leaf = leafFactory.CreateLeaf();
              subNode.Items.Add(leaf);
              characterFactory.Items.Add(subNode);
              // Column x = 4 lands at 0 and x = 0 at 1; row y = 0 lands at startY = 1.5 and y = 6
              // at 0.
              float xresult = 1 - x * ledDistance;
              float yresult = startY - y * ledDistance;
              // Half a leaf's width in grid units; the edge corrections below use it.
              float dim = leaf.Dimension.WidthLeftToCenter * leaf.Size * characterFactory.Size;
              // The outer columns move inward by dim and their neighbors by dim / 2, while the
              // middle column stays in place.
              if (x == xsize - 1)
                xresult += dim;
              else if (x == xsize - 2)
                xresult += dim / 2;
              else if (x == 1)
                xresult -= dim / 2;
              else if (x == 0)
                xresult -= dim;
              // Rows move toward the middle row y = 3 by dim, 2 * dim / 3 or dim / 3, depending on
              // their distance from it.
              if (y == ysize - 1)
                yresult += dim;
              else if (y == ysize - 2)
                yresult += (float)(dim * 2.0 / 3.0);
              else if (y == ysize - 3)
                yresult += dim / 3;
              else if (y == ysize - 5)
                yresult -= dim / 3;
              else if (y == ysize - 6)
                yresult -= (float)(dim * 2.0 / 3.0);
              else if (y == 0)
                yresult -= dim;
              subNode.Offset = new PointF(xresult, yresult);
            }
            index++;
          }
        }
        return root;
      }

      /// <summary>
      /// A character's height is 1.5 times its width in layout units; rootNode_Update uses this for
      /// sizing and its height cap.
      /// </summary>
      public float HeightByWidthRatio
      {
        get
        {
          return (float)1.5;
        }
      }

      #region Nested type: LedLeafFactory

      /// <summary>
      /// Creates LED image leaves that all share one mask brush cache and one alpha value.
      /// </summary>
      class LedLeafFactory : IDisposable
      {
        readonly MaskGdiCache m_cache;
        readonly CachedImage m_image;
        readonly DigitalAppearance m_container;
        readonly ImageLeafDimension m_dimension;
        readonly byte m_offTransparency;

        public LedLeafFactory(CachedImage image, DigitalAppearance container, byte offTransparency)
        {
          m_image = image;
          m_container = container;
          m_offTransparency = offTransparency;
          m_cache = new MaskGdiCache();
          m_dimension = new ImageLeafDimension(image);
        }

        #region IDisposable Members

        public void Dispose()
        {
          m_dimension.Dispose();
        }

        #endregion

        /// <summary>
        /// The cast relies on the style being an LED style, which holds because LedAdapter is
        /// chosen only for Led mappings. Each color mask gets this factory's alpha, 255 for lit
        /// LEDs.
        /// </summary>
        public ImageLeaf CreateLeaf()
        {
          MetaDataLedCharacter l = (MetaDataLedCharacter)m_container.GetLibraryItem();
          ImageLeaf leaf = new ImageLeaf(m_container, m_container, m_image, Flipping.NoFlip, SymmetricProjection.None);
          leaf.MaskBrushesCache = m_cache;
          leaf.Size = l.Volume;
          foreach (Mask mask in leaf.Masks.GetSubset(MaskTypes.Color))
          {
            mask.AlphaTransparency = m_offTransparency;
          }
          return leaf;
        }

        public ImageLeafDimension Dimension
        {
          get
          {
            return m_dimension;
          }
        }
      }
      #endregion
    }

    #endregion
  }
}
