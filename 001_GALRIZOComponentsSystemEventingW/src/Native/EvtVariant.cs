using System;
using System.Runtime.InteropServices;

namespace GALRIZO.Components.SystemEventing.Windows.Native
{
    /// <summary>
    /// EVT_VARIANT: an 8-byte value (or pointer to it), the count of array elements and the type.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Size = 16)]
    internal struct EvtVariant
    {
        [FieldOffset(0)] public IntPtr StringValue;
        [FieldOffset(0)] public byte ByteValue;
        [FieldOffset(0)] public ushort UInt16Value;
        [FieldOffset(0)] public ulong UInt64Value;
        [FieldOffset(8)] public uint Count;
        [FieldOffset(12)] public uint Type;

        /// <summary>
        /// The value boxed as the .NET type of the expected variant type (string, byte, ushort,
        /// ulong, or local DateTime for a FILETIME), or null when the variant holds another type,
        /// for example EvtVarTypeNull for a property the event does not have.
        /// </summary>
        public object GetNullableValue(EVT_VARIANT_TYPE expectedType)
        {
            if ((EVT_VARIANT_TYPE)Type != expectedType)
                return null;

            switch (expectedType)
            {
                case EVT_VARIANT_TYPE.EvtVarTypeString:
                    return Marshal.PtrToStringUni(StringValue);
                case EVT_VARIANT_TYPE.EvtVarTypeUInt8:
                    return ByteValue;
                case EVT_VARIANT_TYPE.EvtVarTypeUInt16:
                    return UInt16Value;
                case EVT_VARIANT_TYPE.EvtVarTypeUInt64:
                case EVT_VARIANT_TYPE.EvtVarTypeHexInt64:
                    return UInt64Value;
                case EVT_VARIANT_TYPE.EvtVarTypeFileTime:
                    return DateTime.FromFileTime((long)UInt64Value);
                default:
                    return null;
            }
        }
    }
}
