/*
 * Adds extension methods so the persist writer and reader can store a GraphicsPath, a Matrix and a
 * VectorialOpacity, each inside its own element named by propertyName. Each Read mirrors its
 * Write: the same keys in the same order, between OpenElement and CloseElement. Changing one side
 * of a pair means changing the other to match.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.VectorialEngine.Serialization;
using DravoTec.WinForms.Gauge.VectorialEngine;

#region DravoTec for Windows
namespace SysaVo.WinForms.Internal
{
#endregion

    static class GaugesSerializationExtenders
    {
        public static void Write(this IPersistWriter writer, string propertyName, System.Drawing.Drawing2D.GraphicsPath path)
        {
            writer.OpenElement(propertyName);

            // The point count is written first, with no key, so Read can size its arrays before it
            // reads the per-point entries. PathTypes and PathPoints have the same length.
            int numPoints = path.PathTypes.Length;
            writer.Write(null, numPoints);

            for (int i = 0; i < numPoints; i++)
            {
                // Keys carry the index, so a three-point path writes PathType0, Point0 through
                // PathType2, Point2.
                writer.Write(string.Format("PathType{0}", i), path.PathTypes[i]);
                writer.Write(string.Format("Point{0}", i), path.PathPoints[i]);
            }
            writer.WriteEnum("FillMode", (ulong)path.FillMode, typeof(FillMode));

            writer.CloseElement();
        }

        /// <summary>
        /// Returns false and leaves path unchanged when the element is absent. Otherwise it
        /// replaces path with a new one built from the stored types, points and fill mode.
        /// </summary>
        public static bool Read(this IPersistReader reader, string propertyName, ref System.Drawing.Drawing2D.GraphicsPath path)
        {
            if (reader.OpenElement(propertyName))
            {
                int numPoints = 0;
                reader.Read(null, ref numPoints);

                // A stored count of 0 gives empty arrays and so an empty path.
                byte[] pathTypes = new byte[numPoints];
                PointF[] pathPoints = new PointF[numPoints];

                for (int i = 0; i < numPoints; i++)
                {
                    reader.Read(string.Format("PathType{0}", i), ref pathTypes[i]);
                    reader.Read(string.Format("Point{0}", i), ref pathPoints[i]);
                }
                bool tmp;
                System.Drawing.Drawing2D.FillMode fillMode = (FillMode)reader.ReadEnum("FillMode", typeof(FillMode), out tmp);

                path = new GraphicsPath(pathPoints, pathTypes, fillMode);
                reader.CloseElement();

                return true;
            }

            return false;
        }

        public static void Write(this IPersistWriter writer, string propertyName, System.Drawing.Drawing2D.Matrix matrix)
        {
            writer.OpenElement(propertyName);

            // A null matrix is stored as Exists=false with no elements, so Read can tell it apart
            // from a real matrix.
            bool exists = !(matrix == null);
            writer.Write("Exists", exists);

            if (exists)
            {
                // Elements holds the six affine values m11, m12, m21, m22, dx and dy, so the
                // identity matrix writes Element0..Element5 as 1, 0, 0, 1, 0, 0.
                for (int i = 0; i < 6; i++)
                {
                    writer.Write(string.Format("Element{0}", i), matrix.Elements[i]);
                }
            }

            writer.CloseElement();
        }


       public static bool Read(this IPersistReader reader, string propertyName, ref System.Drawing.Drawing2D.Matrix matrix)
        {
            // The result is the stored Exists flag. It is false when the element is missing or
            // holds no matrix, and in both cases matrix is left as it was.
            bool retReadSuccessfull = false;
            if (reader.OpenElement(propertyName))
            {

                reader.Read("Exists", ref retReadSuccessfull);

                if (retReadSuccessfull)
                {
                    float[] array = new float[6];

                    for (int i = 0; i < 6; i++)
                    {
                        float tmp = 0;
                        // An element that fails to read stays 0 in the array and the load goes on.
                        bool readSuccessful = reader.Read(string.Format("Element{0}", i), ref tmp);
                        if (readSuccessful)
                        {
                            array[i] = tmp;
                        }
                    }

                    matrix = new System.Drawing.Drawing2D.Matrix(
                        array[0], array[1], array[2], array[3], array[4], array[5]);
                }

                reader.CloseElement();
            }
            return retReadSuccessfull;
        }

        public static void Write(this IPersistWriter writer, string propertyName, VectorialOpacity opacity)
        {

            writer.OpenElement(propertyName);

            writer.Write("Value", opacity.Value);

            writer.CloseElement();
        }

        public static bool Read(this IPersistReader reader, string propertyName, ref VectorialOpacity opacity)
        {
            bool result = false;

            if (reader.OpenElement(propertyName))
            {
                // Success is reported once the element opens, even if Value is missing. In that
                // case f stays 0 and the opacity is built from 0.
                result = true;
                float f = 0;
                reader.Read("Value", ref f);
                opacity = new VectorialOpacity(f);
                reader.CloseElement();
            }

            return result;
        }
    }
}
