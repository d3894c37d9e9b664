/*
 * Finds which tick labels of one scale overlap and sums up the kinds of overlap found. Callers
 * read Status or CollidingMajorLabels, and the first read runs Evaluate. Evaluate sorts the boxes
 * by tick value and tests every pair of visible boxes. Each overlap adds a flag to the status
 * based on the two tickmark types. Overlapping major pairs are kept for the caller. On a radial
 * scale whose min or max end may be hidden, the overlap between the two end labels is handled by
 * hiding one of them. ScaleEndsPair is only filled once Status or CollidingMajorLabels has been
 * read.
 */
using System;
using System.Collections;
using System.Drawing;

using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge.Labeling
{
	internal sealed class CollidingLabelEvaluator
	{
        /// <summary>
        /// Shared with the caller and reordered in place by Evaluate. Evaluate may also hide leaves
        /// in it.
        /// </summary>
        private readonly LeafBoundingBoxSet m_labelBoundingBoxes = null;

		/// <summary>
		/// Caches the result. Once true, later property reads do not test the boxes again.
		/// </summary>
		private bool m_evaluated;

		private ArrayList m_collidingMajorLabels;

		private LabelCollidingStatus m_status;

        private Scale m_relatedScale = null;

        public CollidingLabelEvaluator( LeafBoundingBoxSet labelBoundingBoxes, Scale relatedScale )
        {
            m_labelBoundingBoxes = labelBoundingBoxes;
            m_relatedScale = relatedScale;          
            
            Reset();
        }

		public static TickmarkType ExtractTickmarkType( LeafBoundingBox boundingBox )
		{
            // Each box is expected to target a LabelHitZoneTarget whose labeled object is a
            // Tickmark. Any other target makes the casts throw.
            LabelHitZoneTarget target = ( LabelHitZoneTarget ) boundingBox.Target;
            Tickmark tickmark = ( Tickmark ) target.LabeledObject;
            return tickmark.Type;
		}

		private void Reset()
		{
			m_status = LabelCollidingStatus.NoColliding;
			m_collidingMajorLabels = new ArrayList();
			m_evaluated = false;
            ScaleEndsPair = null;
		}

		private void Evaluate()
		{
            // The status and pair list are built once and reused. Nothing in this class sets the
            // flag back to false after an evaluation.
            if( m_evaluated )
            {
                return;
            }

			this.Reset();

            // Sorting by value means that for i < j the left box never has a higher value than the
            // right one. PairCotainsScaleEnds depends on this order.
            m_labelBoundingBoxes.Sort( new LabelBoundingBoxComparer() );
          
            // Each unordered pair of visible boxes is tested once. For n boxes that is up to
            // n(n-1)/2 tests.
            for( int i = 0; i < m_labelBoundingBoxes.Count; i++ )
            {
                LeafBoundingBox leftBoundingBox = m_labelBoundingBoxes[ i ];
                if( !leftBoundingBox.IsLeafVisible )
                {
                    continue;
                }
                for( int j = i + 1; j < m_labelBoundingBoxes.Count; j++ )
                {
                	LeafBoundingBox rightBoundingBox = m_labelBoundingBoxes[ j ];

                    if( !rightBoundingBox.IsLeafVisible )
                    {
                        continue;
                    }

                    if( !leftBoundingBox.Collide( ( RectangleF ) rightBoundingBox ) )
                    {
                        continue;
                    }
                    
                    TickmarkType leftTickmarkType = ExtractTickmarkType( leftBoundingBox );
                    TickmarkType rightTickmarkType = ExtractTickmarkType( rightBoundingBox );
                    // Taking the min and max of the two types means one branch covers both orders
                    // of a pair, for example Major/Minor and Minor/Major. Combinations not matched
                    // above fall into the final MinorWithMinor branch.
                    TickmarkType minTickmarkType = ( TickmarkType ) Math.Min( ( int ) leftTickmarkType, ( int ) rightTickmarkType );
                    TickmarkType maxTickmarkType = ( TickmarkType ) Math.Max( ( int ) leftTickmarkType, ( int ) rightTickmarkType );
                                       
                    if( minTickmarkType == TickmarkType.Major && maxTickmarkType == TickmarkType.Major )
                    {
                        // Status values are combined with OR. The result collects every kind of
                        // overlap seen, not just the first one.
                        m_status |= LabelCollidingStatus.MajorWithMajor;			

                        TickmarkCollidingPair pair = new TickmarkCollidingPair( leftBoundingBox, rightBoundingBox );

                        if( m_relatedScale is RadialScale )
                        {
                            // The end-label handling only applies to radial scales where at least
                            // one end is allowed to be hidden.
                            if( !m_relatedScale.MaxAlwaysDisplayed || !m_relatedScale.MinAlwaysDisplayed )
                            {
                                LeafBoundingBox minLeaf, maxLeaf;
                                // Only the first colliding major pair that spans MinValue to
                                // MaxValue is handled. Later pairs are added to the list as usual.
                                if(ScaleEndsPair == null && PairCotainsScaleEnds( pair, out minLeaf, out maxLeaf ))
                                {
                                    LeafBoundingBox toBeRemoved;
                                    ScaleEndsPair = pair;
                                    // The max label is hidden when it is not always displayed.
                                    // Otherwise the min label is hidden, which implies
                                    // MinAlwaysDisplayed is false here.
                                    if((!m_relatedScale.MaxAlwaysDisplayed )) {
                                        toBeRemoved = maxLeaf;
                                    } else {
                                        toBeRemoved = minLeaf;
                                    }
                                  
                                    if( maxLeaf.Collide( minLeaf.Bounds ) )
                                    {
                                        // The hidden box is not added to the major pair list. The
                                        // IsLeafVisible checks skip it when it comes up in later
                                        // tests.
                                        toBeRemoved.HideLeaf();
                                        continue;
                                    }
                                }
                            }
                        }
                        m_collidingMajorLabels.Add( pair );
                    }
                    else if( minTickmarkType == TickmarkType.Major && maxTickmarkType == TickmarkType.Medium )
                    {
                        m_status |= LabelCollidingStatus.MajorWithMedium;
                    }
                    else if( minTickmarkType == TickmarkType.Major && maxTickmarkType == TickmarkType.Minor )
                    {
                        m_status |= LabelCollidingStatus.MajorWithMinor;
                    }
                    else if( minTickmarkType == TickmarkType.Medium && maxTickmarkType == TickmarkType.Medium )
                    {
                        m_status |= LabelCollidingStatus.MediumWithMedium;
                    }
                    else if( minTickmarkType == TickmarkType.Medium && maxTickmarkType == TickmarkType.Minor )
                    {
                        m_status |= LabelCollidingStatus.MediumWithMinor;
                    }
                    else 
                    {
                        m_status |= LabelCollidingStatus.MinorWithMinor;
                    }
				}
			}
			m_evaluated = true;
		}

        /// <summary>
        /// Returns true when the lower of the two values equals the scale's MinValue and the higher
        /// equals its MaxValue. Because Evaluate sorts the boxes first, BoundingBox1 holds the
        /// lower value, so min gets BoundingBox1 and max gets BoundingBox2.
        /// </summary>
        private bool PairCotainsScaleEnds( TickmarkCollidingPair pair, out LeafBoundingBox min, out LeafBoundingBox max )
        {
            LabelHitZoneTarget  target1 = ( LabelHitZoneTarget ) pair.BoundingBox1.Target;
            LabelHitZoneTarget  target2 = ( LabelHitZoneTarget ) pair.BoundingBox2.Target;
            double minMaxValue = Math.Min( target1.Value, target2.Value );
            double maxMaxValue = Math.Max( target1.Value, target2.Value );
            min = pair.BoundingBox1;
            max = pair.BoundingBox2;
            if( minMaxValue == m_relatedScale.MinValue && maxMaxValue == m_relatedScale.MaxValue )
            {
                if( target1.Value < target2.Value )
                {
                    min = pair.BoundingBox1;
                    max = pair.BoundingBox2;
                }
                return true;
            }
            return false;
        }

		/// <summary>
		/// Reading this runs Evaluate if it has not run yet. That run can hide an end label as a
		/// side effect.
		/// </summary>
		public LabelCollidingStatus Status
		{
			get
			{
				this.Evaluate();
				return m_status;
			}
		}

		public TickmarkCollidingPair[] CollidingMajorLabels
		{
			get
			{
				this.Evaluate();
				// A new typed array is built on each read. Changing it does not affect the stored
				// list.
				return ( TickmarkCollidingPair[] ) m_collidingMajorLabels.ToArray( typeof( TickmarkCollidingPair ) );
			}
		}

        public  TickmarkCollidingPair ScaleEndsPair 
        {
            get;
            private set;
        }
        
        /// <summary>
        /// Orders boxes by ascending LabelHitZoneTarget.Value. Boxes whose target is not a
        /// LabelHitZoneTarget give null here and throw on the comparison.
        /// </summary>
        private sealed class LabelBoundingBoxComparer :IComparer
        {
            public int Compare( object x, object y )
            {
                LabelHitZoneTarget leftTarget = ( ( LeafBoundingBox ) x ).Target as LabelHitZoneTarget;
                LabelHitZoneTarget rightTarget = ( ( LeafBoundingBox ) y ).Target as LabelHitZoneTarget;  
                return leftTarget.Value.CompareTo( rightTarget.Value );
            }
        }     
	}

	/// <summary>
	/// Holds two overlapping major labels in the order Evaluate found them, lower value first. It
	/// can also look up the base section of each tick.
	/// </summary>
	internal sealed class TickmarkCollidingPair
	{
		private readonly LeafBoundingBox m_boundingBox1;
		private readonly LeafBoundingBox m_boundingBox2;

		public TickmarkCollidingPair( LeafBoundingBox boundingBox1, LeafBoundingBox boundingBox2 )
		{
			m_boundingBox1 = boundingBox1;
			m_boundingBox2 = boundingBox2;
		}

		public LeafBoundingBox BoundingBox1
		{
			get
			{
				return m_boundingBox1;
			}
		}

		public LeafBoundingBox BoundingBox2
		{
			get
			{
				return m_boundingBox2;
			}
		}

		private static BaseSection ExtractBaseSection( LeafBoundingBox boundingBox )
		{
            LabelHitZoneTarget target = ( LabelHitZoneTarget ) boundingBox.Target;
            Tickmark tickmark = ( Tickmark ) target.LabeledObject;
            return tickmark.RelatedBaseSection;
		}

		public BaseSection BaseSection1
		{
			get
			{
				return ExtractBaseSection( this.BoundingBox1 );
			}
		}

		public BaseSection BaseSection2
		{
			get
			{
				return ExtractBaseSection( this.BoundingBox2 );
			}
		}

		public bool AreSameSections
		{
			get
			{
				// The casts to object force a reference comparison, so any == overload on
				// BaseSection is not used.
				return ( ( object ) BaseSection1 == ( object ) BaseSection2 );
			}
		}
	}
}
