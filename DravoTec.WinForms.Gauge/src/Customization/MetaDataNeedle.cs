using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines a needle MetaData.
    /// </summary>
    public sealed class MetaDataNeedle : CenteredMetaDataNonComposite
    {
        /// <summary>
        /// Initializes a new instance of the needle class given the location and rotation point location.
        /// </summary>
        /// <param name="location">The location of the image.</param>
        public MetaDataNeedle(string location): 
                                            base(location, Orientation.Vertical)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataNeedle class.
        /// </summary>
        /// <param name="needle">The needle to copy.</param>
        public MetaDataNeedle(MetaDataNeedle needle): base(needle)
        {
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataNeedle(this);
        }

        /// <summary>
        /// Adds a default hit zone on top and bottom of the needle.
        /// </summary>
        public void AddDefaultHitZones()
        {
            // Hit zones already on the image are disposed and removed before the two default zones
            // are added.
            this.Image.ClearSubHitTests();

            GraphicsPath topPath = new GraphicsPath();
            // The top zone is a 2 by 2 square whose corner is at (0, -1), so it covers x from 0 to
            // 2 and y from -1 to 1.
            topPath.AddRectangle(new System.Drawing.RectangleF(new System.Drawing.PointF(0, -1), new System.Drawing.SizeF(2, 2)));
            this.AddHitZone(IndicatorSubHitTests.IndicatorDraggableTop, topPath);

            GraphicsPath bottomPath = new GraphicsPath();
            // The bottom zone is the same square shifted to x from -2 to 0, so the two zones meet
            // at x = 0.
            bottomPath.AddRectangle(
                new System.Drawing.RectangleF(new System.Drawing.PointF(-2, -1), new System.Drawing.SizeF(2, 2)));
            this.AddHitZone(IndicatorSubHitTests.IndicatorDraggableBottom, bottomPath);
        }

        /// <summary>
        /// Adds a hit zone for detection of drag and drop on the needle.
        /// </summary>
        /// <param name="type">The type of the hit zone.</param>
        /// <param name="path">The path of the hit zone.</param>
        public void AddHitZone(IndicatorSubHitTests type, GraphicsPath path)
        {
            // The path is kept by the hit zone and is disposed together with it when the zones are
            // cleared.
            this.Image.AddSubHitTest(new IndicatorSubHitZone(type, path));
        }
    }
}
