/*
 * Exposes one keyword lookup to COM, returning a string plus a ref string.
 */
using System.Runtime.InteropServices;

namespace kabucomRTD
{
    [ComVisible(true)]
    public interface IClassKabucomEx
    {
        string DLookupSymbolStock(ref string oErr, string aKeyword);
    }
}
