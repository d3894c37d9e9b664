/*
 * Converts a VectorialImageState to or from a stream, as binary or as XML, with the format chosen
 * once at construction. Both directions build a persister for that format and open it with Start.
 * The image then saves or loads itself through IPersistable, and the persister is disposed
 * afterwards even if this fails.
 */
using System;
using System.IO;
using System.Globalization;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Serialization
{
  internal class VectorialImageSerializer
  {
    /// <summary>
    /// Any value other than Binary selects XML, and the same value decides both writing and
    /// reading.
    /// </summary>
    VectorialImageSerializationType m_type;

    public VectorialImageSerializer( VectorialImageSerializationType type )
    {
      m_type = type;
    }

    public void Serialize( VectorialImageState image, Stream stream )
    {
      IPersistWriter pers = null;

      try
      {
        if( m_type == VectorialImageSerializationType.Binary )
          pers = new PersistBinaryWrite( stream );
        else
        {
          PersistXmlWrite xmlPers = new PersistXmlWrite( stream, CultureInfo.CurrentCulture );
          xmlPers.SerializationType = SerializationType.Gauge;
          pers = xmlPers;
        }

        Start( pers );

        ( (IPersistable) image ).Save( pers );
      }
      finally
      {
        // pers stays null if its constructor throws, so nothing is disposed then.
        if( pers != null )
          pers.Dispose();
      }
    }

    private void Start( IPersistBase pers )
    {
      // Reader and writer both pass the type name of VectorialImageState.
      pers.Start( this, typeof( VectorialImageState ).Name );
    }

    public VectorialImageState Deserialize( Stream stream )
    {
      IPersistReader pers = null;

      // If loading throws, the exception propagates and this instance is never returned.
      VectorialImageState image = new VectorialImageState();

      try
      {
        if( m_type == VectorialImageSerializationType.Binary )
          pers = new PersistBinaryRead( stream );
        else
        {
          PersistXmlRead xmlPers = new PersistXmlRead( stream, CultureInfo.CurrentCulture );
          xmlPers.SerializationType = SerializationType.Gauge;
          pers = xmlPers;
        }

        Start( pers );

        ( (IPersistable) image ).Load( pers );
      }
      finally
      {
        if( pers != null )
          pers.Dispose();
      }

      return image;
    }
  }
}
