/*
 * Declares the COM event interfaces of the Windows Image Mastering API v2 (IMAPI2), so managed
 * code can receive progress and device notifications from disc-format, erase, write-engine,
 * disc-master and file-system-image objects. Each D-prefixed interface is a dispatch source whose
 * methods COM calls by their DispId numbers. The _Event interfaces and their delegates let .NET
 * code subscribe with ordinary C# events. The ComEventInterface attribute ties each of them to its
 * source interface and to an event-provider type that handles the connection-point wiring.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
namespace IMAPI2.Interop
{
    #region IMAPI2.Interop
    /// <summary>
    /// The Guid is the interface ID that COM looks up; it must match the type library exactly, or
    /// the runtime cannot bind this interface.
    /// </summary>
    [ComImport]
    [Guid("2735413C-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DDiscFormat2DataEvents
    {
        /// <summary>
        /// COM calls Update by dispatch number 512, so renaming the method has no effect but
        /// changing the number breaks delivery.
        /// </summary>
        [DispId(512)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Update([In][MarshalAs(UnmanagedType.IDispatch)] object sender, [In][MarshalAs(UnmanagedType.IDispatch)] object progress);
    }

    [ComImport]
    [Guid("2735413A-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DDiscFormat2EraseEvents
    {
        /// <summary>
        /// Both counts are in seconds: a handler receives elapsed and estimated total time, so 30
        /// of 120 means a quarter of the erase is done.
        /// </summary>
        [DispId(512)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Update([In][MarshalAs(UnmanagedType.IDispatch)] object sender, [In] int elapsedSeconds, [In] int estimatedTotalSeconds);
    }

    [ComImport]
    [Guid("27354142-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DDiscFormat2RawCDEvents
    {
        /// <summary>
        /// Same shape and DispId as the data-format Update; the progress argument arrives as a
        /// dispatch object.
        /// </summary>
        [DispId(512)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Update([In][MarshalAs(UnmanagedType.IDispatch)] object sender, [In][MarshalAs(UnmanagedType.IDispatch)] object progress);
    }

    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    [Guid("2735413F-7F64-5B0F-8F00-5D77AFBE261E")]
    public interface DDiscFormat2TrackAtOnceEvents
    {
        /// <summary>
        /// Track-at-once progress uses the same DispId 512 convention as the other disc-format
        /// sources.
        /// </summary>
        [DispId(512)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Update([In][MarshalAs(UnmanagedType.IDispatch)] object sender, [In][MarshalAs(UnmanagedType.IDispatch)] object progress);
    }

    [ComImport]
    [Guid("27354131-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DDiscMaster2Events
    {
        /// <summary>
        /// Added and removed differ only by DispId, 256 versus 257; uniqueId is the string
        /// identifying the recorder involved.
        /// </summary>
        [DispId(256)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void NotifyDeviceAdded([In][MarshalAs(UnmanagedType.IDispatch)] object sender, string uniqueId);
        [DispId(257)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void NotifyDeviceRemoved([In][MarshalAs(UnmanagedType.IDispatch)] object sender, string uniqueId);
    }

    [ComImport]
    [Guid("2C941FDF-975B-59BE-A960-9A2A262853A5")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DFileSystemImageEvents
    {
        /// <summary>
        /// copiedSectors against totalSectors gives write progress, so 512 of 2048 is 25 percent;
        /// currentFile names the file being processed.
        /// </summary>
        [DispId(256)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Update([In][MarshalAs(UnmanagedType.IDispatch)] object sender, string currentFile, [In] int copiedSectors, [In] int totalSectors);
    }

    [ComImport]
    [Guid("D25C30F9-4087-4366-9E24-E55BE286424B")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DFileSystemImageImportEvents
    {
        /// <summary>
        /// Directory and file counts are reported separately, each as imported so far against
        /// total, along with the file-system type being read.
        /// </summary>
        [DispId(257)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void UpdateImport([In][MarshalAs(UnmanagedType.IDispatch)] object sender, FsiFileSystems fileSystem, string currentItem, int importedDirectoryItems, int totalDirectoryItems, int importedFileItems, int totalFileItems);
    }

    /// <summary>
    /// Hidden and not COM-visible, this is a managed-only view of the import source above, used to
    /// subscribe with += on UpdateImport.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    [ComEventInterface(typeof(DFileSystemImageImportEvents), typeof(DFileSystemImageImport_EventProvider))]
    public interface DFileSystemImageImport_Event
    {
        event DFileSystemImageImport_EventHandler UpdateImport;
    }

    /// <summary>
    /// StdCall matches the COM calling convention, and the parameters mirror UpdateImport
    /// one-for-one so the provider can forward each call.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate void DFileSystemImageImport_EventHandler([In][MarshalAs(UnmanagedType.IDispatch)] object sender, FsiFileSystems fileSystem, string currentItem, int importedDirectoryItems, int totalDirectoryItems, int importedFileItems, int totalFileItems);

    /// <summary>
    /// Managed event view of DFileSystemImageEvents, wired through its own provider type.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    [ComEventInterface(typeof(DFileSystemImageEvents), typeof(DFileSystemImage_EventProvider))]
    public interface DFileSystemImage_Event
    {
        event DFileSystemImage_EventHandler Update;
    }

    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate void DFileSystemImage_EventHandler([In][MarshalAs(UnmanagedType.IDispatch)] object sender, string currentFile, int copiedSectors, int totalSectors);


    /// <summary>
    /// Write-engine progress source; note that its DispId is 256 here, not 512 as in the
    /// disc-format events.
    /// </summary>
    [ComImport]
    [Guid("27354137-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface DWriteEngine2Events
    {
        [DispId(256)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Update([In][MarshalAs(UnmanagedType.IDispatch)] object sender, [In][MarshalAs(UnmanagedType.IDispatch)] object progress);
    }

    /// <summary>
    /// Managed event view of DWriteEngine2Events, so write progress can be received through a C#
    /// Update event.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    [ComEventInterface(typeof(DWriteEngine2Events), typeof(DWriteEngine2_EventProvider))]
    public interface DWriteEngine2_Event
    {
        event DWriteEngine2_EventHandler Update;
    }
    #endregion
}
