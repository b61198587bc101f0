/*
 * Declares Excel's real-time data server interface by its COM identity and dispatch ids 10 to 15,
 * so Excel can drive a .NET server through it. Excel calls ServerStart once, ConnectData and
 * DisconnectData for each topic, RefreshData after each UpdateNotify, Heartbeat to check that the
 * server is alive, and ServerTerminate at the end.
 */
#pragma warning disable CS1591

namespace Microsoft.Office.Interop.Excel
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [Guid("EC0E6191-DB51-11D3-8F3E-00C04F3651B8")]
    public interface IRtdServer
    {
        
        [DispId(10)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int ServerStart([In()] [MarshalAs(UnmanagedType.Interface)] IRTDUpdateEvent CallbackObject);
        
        /// <summary>
        /// Strings carries the formula's arguments, and GetNewValues tells Excel whether to use the
        /// returned value right away.
        /// </summary>
        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object ConnectData([In()] int TopicID, [In()] ref Array Strings, [In()] [Out()] ref bool GetNewValues);
        
        /// <summary>
        /// Returns a 2-by-n array of topic ids and values and writes n back into TopicCount.
        /// </summary>
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        Array RefreshData([In()] [Out()] ref int TopicCount);
        
        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void DisconnectData([In()] int TopicID);
        
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int Heartbeat();
        
        [DispId(15)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void ServerTerminate();
    }
}
