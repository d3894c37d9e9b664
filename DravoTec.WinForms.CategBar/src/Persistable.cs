using System;
using System.Drawing;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms
{
    /// <summary>
    /// An object that saves and loads itself with one method: the same calls read or write,
    /// depending on the persister (see PersistBaseExtensions).
    /// </summary>
    public interface IPersistable
    {
        void Serialize(bool saving, IPersistBase pers);
    }

    /// <summary>
    /// The read-or-write calls of IPersistable.Serialize: on an IPersistWriter each one writes
    /// the value, on an IPersistReader it reads it back. Values are always written, so binary
    /// streams read back in the same order.
    /// </summary>
    [CLSCompliant(false)]
    public static class PersistBaseExtensions
    {
        public static void Serialize(this IPersistBase pers, string name, ref Color value)
        {
            IPersistWriter writer = pers as IPersistWriter;
            if (writer != null)
                writer.Write(name, value);
            else
                ((IPersistReader)pers).Read(name, ref value);
        }

        /// <summary>
        /// A value missing from the stream is read as defaultValue.
        /// </summary>
        public static void Serialize(this IPersistBase pers, string name, ref int value, int defaultValue)
        {
            IPersistWriter writer = pers as IPersistWriter;
            if (writer != null)
                writer.Write(name, value);
            else if (!((IPersistReader)pers).Read(name, ref value))
                value = defaultValue;
        }

        /// <summary>
        /// Returns the value written, or the value read (defaultValue when it is missing), boxed
        /// as the type of value.
        /// </summary>
        public static Enum Serialize(this IPersistBase pers, string name, Enum value, Enum defaultValue)
        {
            Type type = value.GetType();
            IPersistWriter writer = pers as IPersistWriter;
            if (writer != null)
            {
                ulong n = Enum.GetUnderlyingType(type) == typeof(ulong)
                    ? Convert.ToUInt64(value)
                    : unchecked((ulong)Convert.ToInt64(value));
                writer.WriteEnum(name, n, type);
                return value;
            }
            bool wasRead;
            ulong read = ((IPersistReader)pers).ReadEnum(name, type, out wasRead);
            return wasRead ? (Enum)Enum.ToObject(type, read) : defaultValue;
        }

        /// <summary>
        /// Persists obj as an element of its own name. obj is loaded into the instance it already
        /// is (its type is kept, ObjFlags.LimitedPoly) and everything it persists is followed
        /// (ObjFlags.InfiniteDepth); an object that is not IPersistable gives an empty element.
        /// className names the stored class for objects whose type may change; it is not needed
        /// for such objects and may be null. Returns obj.
        /// </summary>
        public static object Serialize(this IPersistBase pers, string name, object obj, string className, ObjFlags flags)
        {
            IPersistable persistable = obj as IPersistable;
            bool saving = pers is IPersistWriter;
            if (!pers.OpenElement(name) && !saving)
                return obj;
            if (persistable != null)
                persistable.Serialize(saving, pers);
            pers.CloseElement();
            return obj;
        }
    }
}
