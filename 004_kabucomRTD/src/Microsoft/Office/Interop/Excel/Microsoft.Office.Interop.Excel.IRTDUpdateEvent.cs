/*
 * Declares Excel's real-time data callback interface by its COM identity. The server calls
 * UpdateNotify to tell Excel that new values are waiting to be pulled with RefreshData.
 */
#pragma warning disable CS1591

namespace Microsoft.Office.Interop.Excel
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("A43788C1-D91B-11D3-8F39-00C04F3651B8")]
    public interface IRTDUpdateEvent
    {
        
        [DispId(10)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void UpdateNotify();
    }
}
