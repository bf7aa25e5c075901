using System.Runtime.InteropServices;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// The native buffers of the data classes: @new hands out n bytes set to zero, delete frees
    /// them.
    /// </summary>
    internal static unsafe class Module1
    {
        public static void* @new(int n)
        {
            byte* buffer = (byte*)Marshal.AllocHGlobal(n);
            for (int i = 0; i < n; i++)
            {
                buffer[i] = 0;
            }
            return buffer;
        }

        public static void delete(void* buffer)
        {
            Marshal.FreeHGlobal((System.IntPtr)buffer);
        }
    }
}
