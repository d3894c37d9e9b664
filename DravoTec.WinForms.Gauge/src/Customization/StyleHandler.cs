namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the BuiltInMetaDataResolve event.
    /// </summary>
    public delegate void BuiltInMetaDataResolveHandler(object sender, BuiltInMetaDataResolveEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the CustomStyleResolve event.
    /// </summary>
    public delegate void CustomMetaDataResolveHandler(object sender, CustomMetaDataResolveEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the DigitalMappingResolve event.
    /// </summary>
    public delegate void DigitalMappingResolveHandler(object sender, DigitalMappingResolveEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the loading of meta data.
    /// </summary>
    public delegate void MetaDataLoadHandler(object sender, MetaDataLoadEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the loading of a palette.
    /// </summary>
    public delegate void PaletteLoadHandler(object sender, PaletteLoadEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the PaletteResolve event.
    /// </summary>
    public delegate void PaletteResolveHandler(object sender, PaletteResolveEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the loading of a vectorial image.
    /// </summary>
    public delegate void VectorialImageLoadHandler(object sender, VectorialImageLoadEventArgs e);

    /// <summary>
    /// The delegate that refers the handler event
    /// associated to the VectorialImageResolve event.
    /// </summary>
    public delegate void VectorialImageResolveHandler(object sender, VectorialImageResolveEventArgs e);
}
