/*
 * Contracts for customization data: metadata that can be cloned, disposed and loaded for a target
 * gauge kind, with narrower views for borders, fillers and custom centers, and a resource library
 * that raises resolve events.
 */
using System;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.Customization
{
    public interface IHasGdiCache
    {
        void DisposeGdiCache();
    }

    public interface IMetaData : ICloneable, IDisposable
    {
        /// <summary>
        /// Target holds StyleTargetTypes flags, so one metadata object can name several gauge kinds
        /// at once.
        /// </summary>
        StyleTargetTypes Target { get; set; }
        void Load();
    }

    public interface IMetaDataBorder : IMetaData
    {
        PointF DefaultDesignTimeAnnotationLocation { get; set; }
    }

    public interface IMetaDataFiller : IMetaData
    {
        bool Repeater { get; }
    }

    public interface IMetaDataWithCustomCenter : IMetaData
    {
        float YCenter { get; set; }
        PointF Center { get; set; }
    }

    public interface IResourceLibrary : IDisposable
    {
        event PaletteResolveHandler PaletteResolve;
        event DigitalMappingResolveHandler DigitalMappingResolve;
        event VectorialImageResolveHandler VectorialImageResolve;
        event BuiltInMetaDataResolveHandler BuiltInMetaDataResolve;
        event CustomMetaDataResolveHandler CustomMetaDataResolve;
        void Clear();
    }
}
