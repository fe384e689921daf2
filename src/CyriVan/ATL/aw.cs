/*
 * A four-byte struct with sequential layout, for native interop, whose two static methods pass
 * their pointer arguments unchanged to Module1.bgr and Module1.bgs and hold no state of their own.
 */
namespace ATL
{
    using Microsoft.VisualC;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [StructLayout(LayoutKind.Sequential, Size = 4), MiscellaneousBits(0x40), DebugInfoInPDB, NativeCppClass]
    internal struct aw
    {
        // Methods
        [SpecialName]
        public static unsafe void big(aw* c, aw* e)
        {
            Module1.bgr(c, e);
        }

		[SpecialName]
        public static unsafe void bih(aw* c)
        {
            Module1.bgs(c);
        }
    }

   
}
