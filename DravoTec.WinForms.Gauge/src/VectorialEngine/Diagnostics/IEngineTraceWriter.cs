/*
 * Lets an engine object write its trace to a given listener.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics {
    interface IEngineTraceWriter
    {
        void Trace(EngineTraceListener listener);
    }
}
