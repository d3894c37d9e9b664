/*
 * Describes one grid row or column. Subclasses parse its requested size unit and minimum from
 * markup attributes, and the grid panel later writes back the computed size and start offset
 * during layout.
 */
namespace SysaVo.WinForms.Internal.Vector
{
    internal class TrackDefinition : XamlObject
    {
        protected Unit sizeUnit;
        private float size;
        private float offset;
        /// <summary>
        /// Read only for Auto tracks, where it acts as a floor on the measured child size.
        /// </summary>
        protected float minSize;

        public Unit GetUnit()
        {
            return sizeUnit;
        }

        public float GetSize()
        {
            return size;
        }

        public void SetSize(float value)
        {
            size = value;
        }

        public float GetOffset()
        {
            return offset;
        }

        public void SetOffset(float value)
        {
            offset = value;
        }

        public float GetMinSize()
        {
            return minSize;
        }
    }

    internal class RowDefinition : TrackDefinition, IXamlObject
    {
        /// <summary>
        /// Height, or its short form H, sets the size unit, and MinHeight sets the floor; both
        /// return true. Any other attribute goes to the base parser, and its result is returned.
        /// </summary>
        public override bool ParseValue(string pn, string v)
        {
            switch(pn)
            {
            case "Height":
            case "H":
                this.sizeUnit = Unit.Parse(v);
                break;

            case "MinHeight":
                this.minSize = VectorUtils.ParseFloat(v);
                break;

            default:
                return base.ParseValue(pn, v);
            }
            return true;
        }

        /// <summary>
        /// Sends calls made through the interface to the public override above.
        /// </summary>
        bool IXamlObject.ParseValue(string name, string value)
        {
            return ParseValue(name, value);
        }
    }

    internal class ColumnDefinition : TrackDefinition, IXamlObject
    {
        /// <summary>
        /// Works the same way as the row parser, using Width, W and MinWidth.
        /// </summary>
        public override bool ParseValue(string pn, string v)
        {
            switch(pn)
            {
            case "Width":
            case "W":
                this.sizeUnit = Unit.Parse(v);
                break;

            case "MinWidth":
                this.minSize = VectorUtils.ParseFloat(v);
                break;

            default:
                return base.ParseValue(pn, v);
            }
            return true;
        }

        bool IXamlObject.ParseValue(string name, string value)
        {
            return ParseValue(name, value);
        }
    }
}
