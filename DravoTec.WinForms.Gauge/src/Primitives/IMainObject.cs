namespace DravoTec.WinForms.Gauge.Primitives {
    /// <summary>
    /// Describes the behavior of a main object
    /// </summary>
    /// <remarks>Main indicators are those indicators or range markers which count in the
    /// layout.</remarks>
    public interface IMainObject {
        /// <summary>Determines whether the given object is a main one or not</summary>
        bool Main { get; set;}

        /// <summary>
        /// Updates the main status of the current object
        /// </summary>
        void UpdateMainStatus();
    }
}
