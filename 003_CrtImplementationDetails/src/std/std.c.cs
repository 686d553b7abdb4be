/*
 * Declares a fixed 24-byte native string layout and copies one such string into another through
 * NativeMethods.CopyString, skipping the copy when the target is null.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace std
{
    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [UnsafeValueType]
    [NativeCppClass]
    public unsafe struct basic_string
    {
        public static unsafe void MarshalCopy(basic_string* aTarget, basic_string* aSource)
        {
            if (aTarget != null)
            {
                NativeMethods.CopyString(aTarget, aSource);
            }
        }
    }
}
