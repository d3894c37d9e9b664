/*
 * Declares two attributes, one for classes, structs and interfaces and one for properties, that
 * only hold settings as get/set properties and carry no logic of their own. Both are marked
 * Conditional("NEVER"), so the compiler leaves their usages out of the built assembly unless a
 * NEVER symbol is defined, and their settings can only be read from the source. The constructors
 * set just the defaults that differ from false or null.
 */
using System;
using System.Diagnostics;

namespace SysaVo.WinForms.Internal
{
    [Conditional("NEVER")]
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Interface)]
    internal sealed class GenerateClassCodeAttribute : Attribute
    {
        public GenerateClassCodeAttribute()
        {
            // UsePropertyManager and GenerateSerializationCode start as true, while
            // SerializeToProperties stays false and ContentMaskTypeName null unless a usage sets
            // them.
            UsePropertyManager = true;
            GenerateSerializationCode =  true;
        }

        public bool UsePropertyManager { get; set; }
        public bool GenerateSerializationCode { get; set; }
        public bool SerializeToProperties { get; set; }
        public string ContentMaskTypeName { get; set; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    [Conditional("NEVER")]
    internal sealed class ManagedPropertyAttribute : Attribute
    {
        public ManagedPropertyAttribute()
        {
            // Only these two flags start as true; every other flag starts false, Version starts at
            // 0 and every string property starts null.
            GenerateShouldSerializeMethod = true;
            TrackChanges = true;
        }

        public bool Ignore { get; set; }
        public bool GenerateShouldSerializeMethod { get; set; }
        public string FieldName { get; set; }
        public string BitOfFlag { get; set; }
        public bool BinaryOnly { get; set; }
        public bool HumanReadableOnly { get; set; }
        public bool ReuseInSerialization { get; set; }
        public string ShouldSerializeMethodAccessLevel { get; set; }
        public string ResetMethodAccessLevel { get; set; }
        public bool TrackChanges { get; set; }
        public string DefaultValueCode { get; set; }
        public string SerializeCondition { get; set; }
        public string SerializeContentFlag { get; set; }
        public bool CustomSerialization { get; set; }
        public bool SerializeType { get; set; }
        public bool SerializeItemType { get; set; }
        public bool SerializeAsCollection { get; set; }
        public bool ResetIfNotRead { get; set; }
        public int Version { get; set; }
        public bool IsKnownType { get; set; }
        public bool SerializeAsDictionary { get; set; }
        public bool TrackChildChanges { get; set; }
    }
}
