using System.Runtime.InteropServices;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// The native buffers of the data classes: Allocate hands out n bytes set to zero, Free frees
    /// them.
    /// </summary>
    internal static unsafe class NativeBuffer
    {
        public static void* Allocate(int n)
        {
            byte* buffer = (byte*)Marshal.AllocHGlobal(n);
            for (int i = 0; i < n; i++)
            {
                buffer[i] = 0;
            }
            return buffer;
        }

        public static void Free(void* buffer)
        {
            Marshal.FreeHGlobal((System.IntPtr)buffer);
        }
    }
}
