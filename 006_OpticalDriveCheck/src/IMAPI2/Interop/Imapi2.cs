using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace IMAPI2.Interop
{
    /// <summary>
    /// The IMAPI2 objects the drive check uses (imapi2.dll, Windows only), declared from the API's
    /// documentation. Each interface carries the IID of its IMAPI2 interface and lists its members in
    /// vtable order up to the last one used, so the slot order must not change. Each ...Class is the
    /// creatable object (CLSID).
    /// </summary>
    public enum IMAPI_PROFILE_TYPE
    {
        IMAPI_PROFILE_TYPE_INVALID = 0x0,
        IMAPI_PROFILE_TYPE_NON_REMOVABLE_DISK = 0x1,
        IMAPI_PROFILE_TYPE_REMOVABLE_DISK = 0x2,
        IMAPI_PROFILE_TYPE_MO_ERASABLE = 0x3,
        IMAPI_PROFILE_TYPE_MO_WRITE_ONCE = 0x4,
        IMAPI_PROFILE_TYPE_AS_MO = 0x5,
        IMAPI_PROFILE_TYPE_CDROM = 0x8,
        IMAPI_PROFILE_TYPE_CD_RECORDABLE = 0x9,
        IMAPI_PROFILE_TYPE_CD_REWRITABLE = 0xA,
        IMAPI_PROFILE_TYPE_DVDROM = 0x10,
        IMAPI_PROFILE_TYPE_DVD_DASH_RECORDABLE = 0x11,
        IMAPI_PROFILE_TYPE_DVD_RAM = 0x12,
        IMAPI_PROFILE_TYPE_DVD_DASH_REWRITABLE = 0x13,
        IMAPI_PROFILE_TYPE_DVD_DASH_RW_SEQUENTIAL = 0x14,
        IMAPI_PROFILE_TYPE_DVD_DASH_R_DUAL_SEQUENTIAL = 0x15,
        IMAPI_PROFILE_TYPE_DVD_DASH_R_DUAL_LAYER_JUMP = 0x16,
        IMAPI_PROFILE_TYPE_DVD_PLUS_RW = 0x1A,
        IMAPI_PROFILE_TYPE_DVD_PLUS_R = 0x1B,
        IMAPI_PROFILE_TYPE_DDCDROM = 0x20,
        IMAPI_PROFILE_TYPE_DDCD_RECORDABLE = 0x21,
        IMAPI_PROFILE_TYPE_DDCD_REWRITABLE = 0x22,
        IMAPI_PROFILE_TYPE_DVD_PLUS_RW_DUAL = 0x2A,
        IMAPI_PROFILE_TYPE_DVD_PLUS_R_DUAL = 0x2B,
        IMAPI_PROFILE_TYPE_BD_ROM = 0x40,
        IMAPI_PROFILE_TYPE_BD_R_SEQUENTIAL = 0x41,
        IMAPI_PROFILE_TYPE_BD_R_RANDOM_RECORDING = 0x42,
        IMAPI_PROFILE_TYPE_BD_REWRITABLE = 0x43,
        IMAPI_PROFILE_TYPE_HD_DVD_ROM = 0x50,
        IMAPI_PROFILE_TYPE_HD_DVD_RECORDABLE = 0x51,
        IMAPI_PROFILE_TYPE_HD_DVD_RAM = 0x52,
        IMAPI_PROFILE_TYPE_NON_STANDARD = 0xFFFF
    }

    public enum FsiFileSystems
    {
        FsiFileSystemNone = 0,
        FsiFileSystemISO9660 = 1,
        FsiFileSystemJoliet = 2,
        FsiFileSystemUDF = 4,
        FsiFileSystemUnknown = 0x40000000
    }

    /// <summary>
    /// IDiscMaster2: enumerates the unique ids of the optical drives.
    /// </summary>
    [ComImport]
    [Guid("27354130-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    [CoClass(typeof(MsftDiscMaster2Class))]
    public interface MsftDiscMaster2 : IEnumerable
    {
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        string this[int index] { get; }
        int Count { get; }
        bool IsSupportedEnvironment { get; }
    }

    [ComImport]
    [Guid("2735412E-7F64-5B0F-8F00-5D77AFBE261E")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class MsftDiscMaster2Class : MsftDiscMaster2
    {
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
        public virtual extern string this[int index] { get; }
        public virtual extern int Count { get; }
        public virtual extern bool IsSupportedEnvironment { get; }
    }

    /// <summary>
    /// IDiscRecorder2: one optical drive. The array properties are SAFEARRAYs of VARIANT (profiles
    /// as boxed ints, volume paths as strings).
    /// </summary>
    [ComImport]
    [Guid("27354133-7F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    [CoClass(typeof(MsftDiscRecorder2Class))]
    public interface MsftDiscRecorder2
    {
        void EjectMedia();
        void CloseTray();
        void AcquireExclusiveAccess(bool force, string clientName);
        void ReleaseExclusiveAccess();
        void DisableMcn();
        void EnableMcn();
        void InitializeDiscRecorder(string recorderUniqueId);
        string ActiveDiscRecorder { get; }
        string VendorId { get; }
        string ProductId { get; }
        string ProductRevision { get; }
        string VolumeName { get; }
        object[] VolumePathNames { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        bool DeviceCanLoadMedia { get; }
        int LegacyDeviceNumber { get; }
        object[] SupportedFeaturePages { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        object[] CurrentFeaturePages { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        object[] SupportedProfiles { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        object[] CurrentProfiles { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
    }

    [ComImport]
    [Guid("2735412D-7F64-5B0F-8F00-5D77AFBE261E")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class MsftDiscRecorder2Class : MsftDiscRecorder2
    {
        public virtual extern void EjectMedia();
        public virtual extern void CloseTray();
        public virtual extern void AcquireExclusiveAccess(bool force, string clientName);
        public virtual extern void ReleaseExclusiveAccess();
        public virtual extern void DisableMcn();
        public virtual extern void EnableMcn();
        public virtual extern void InitializeDiscRecorder(string recorderUniqueId);
        public virtual extern string ActiveDiscRecorder { get; }
        public virtual extern string VendorId { get; }
        public virtual extern string ProductId { get; }
        public virtual extern string ProductRevision { get; }
        public virtual extern string VolumeName { get; }
        public virtual extern object[] VolumePathNames { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        public virtual extern bool DeviceCanLoadMedia { get; }
        public virtual extern int LegacyDeviceNumber { get; }
        public virtual extern object[] SupportedFeaturePages { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        public virtual extern object[] CurrentFeaturePages { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        public virtual extern object[] SupportedProfiles { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        public virtual extern object[] CurrentProfiles { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
    }

    /// <summary>
    /// IDiscFormat2Data: the IDiscFormat2 members first, then the recorder it writes with.
    /// </summary>
    [ComImport]
    [Guid("27354153-9F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    [CoClass(typeof(MsftDiscFormat2DataClass))]
    public interface MsftDiscFormat2Data
    {
        bool IsRecorderSupported(MsftDiscRecorder2 recorder);
        bool IsCurrentMediaSupported(MsftDiscRecorder2 recorder);
        bool MediaPhysicallyBlank { get; }
        bool MediaHeuristicallyBlank { get; }
        object[] SupportedMediaTypes { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        MsftDiscRecorder2 Recorder { set; }
    }

    [ComImport]
    [Guid("2735412A-7F64-5B0F-8F00-5D77AFBE261E")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class MsftDiscFormat2DataClass : MsftDiscFormat2Data
    {
        public virtual extern bool IsRecorderSupported(MsftDiscRecorder2 recorder);
        public virtual extern bool IsCurrentMediaSupported(MsftDiscRecorder2 recorder);
        public virtual extern bool MediaPhysicallyBlank { get; }
        public virtual extern bool MediaHeuristicallyBlank { get; }
        public virtual extern object[] SupportedMediaTypes { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        public virtual extern MsftDiscRecorder2 Recorder { set; }
    }

    /// <summary>
    /// IDiscFormat2Erase: the IDiscFormat2 members first, then the erase settings; its progress
    /// comes as the Update event of DDiscFormat2EraseEvents.
    /// </summary>
    [ComImport]
    [Guid("27354156-8F64-5B0F-8F00-5D77AFBE261E")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    [CoClass(typeof(MsftDiscFormat2EraseClass))]
    public interface MsftDiscFormat2Erase : DiscFormat2Erase_Event
    {
        bool IsRecorderSupported(MsftDiscRecorder2 recorder);
        bool IsCurrentMediaSupported(MsftDiscRecorder2 recorder);
        bool MediaPhysicallyBlank { get; }
        bool MediaHeuristicallyBlank { get; }
        object[] SupportedMediaTypes { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        MsftDiscRecorder2 Recorder { set; get; }
        bool FullErase { set; get; }
        int CurrentPhysicalMediaType { get; }
        string ClientName { set; get; }
        void EraseMedia();
    }

    [ComImport]
    [Guid("2735412B-7F64-5B0F-8F00-5D77AFBE261E")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComSourceInterfaces("IMAPI2.Interop.DDiscFormat2EraseEvents\0")]
    public class MsftDiscFormat2EraseClass : MsftDiscFormat2Erase
    {
        public virtual extern bool IsRecorderSupported(MsftDiscRecorder2 recorder);
        public virtual extern bool IsCurrentMediaSupported(MsftDiscRecorder2 recorder);
        public virtual extern bool MediaPhysicallyBlank { get; }
        public virtual extern bool MediaHeuristicallyBlank { get; }
        public virtual extern object[] SupportedMediaTypes { [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] get; }
        public virtual extern MsftDiscRecorder2 Recorder { set; get; }
        public virtual extern bool FullErase { set; get; }
        public virtual extern int CurrentPhysicalMediaType { get; }
        public virtual extern string ClientName { set; get; }
        public virtual extern void EraseMedia();
        [method: MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern event DiscFormat2Erase_EventHandler Update;
    }

    /// <summary>
    /// Managed event faces of the IMAPI2 event dispinterfaces: the runtime hands a handler added to
    /// a COM object's event to the named provider, which connects a sink to the object's
    /// connection point for the source interface.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    [ComEventInterface(typeof(DDiscFormat2EraseEvents), typeof(DiscFormat2Erase_EventProvider))]
    public interface DiscFormat2Erase_Event
    {
        event DiscFormat2Erase_EventHandler Update;
    }

    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate void DiscFormat2Erase_EventHandler([In][MarshalAs(UnmanagedType.IDispatch)] object sender, int elapsedSeconds, int estimatedTotalSeconds);

    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate void DWriteEngine2_EventHandler([In][MarshalAs(UnmanagedType.IDispatch)] object sender, [In][MarshalAs(UnmanagedType.IDispatch)] object progress);

    /// <summary>
    /// Keeps the sinks advised on one connection point of a COM object, one cookie per handler.
    /// </summary>
    internal sealed class ConnectionPointSinks : IDisposable
    {
        private IConnectionPoint connectionPoint;
        private Dictionary<Delegate, int> cookies = new Dictionary<Delegate, int>();

        internal ConnectionPointSinks(object source, Type sourceInterface)
        {
            Guid iid = sourceInterface.GUID;
            ((IConnectionPointContainer)source).FindConnectionPoint(ref iid, out connectionPoint);
        }

        internal void Advise(Delegate handler, object sink)
        {
            int cookie;
            connectionPoint.Advise(sink, out cookie);
            cookies[handler] = cookie;
        }

        internal void Unadvise(Delegate handler)
        {
            int cookie;
            if (cookies.TryGetValue(handler, out cookie))
            {
                connectionPoint.Unadvise(cookie);
                cookies.Remove(handler);
            }
        }

        public void Dispose()
        {
            foreach (int cookie in cookies.Values)
                connectionPoint.Unadvise(cookie);
            cookies.Clear();
            Marshal.ReleaseComObject(connectionPoint);
        }
    }

    internal sealed class DiscFormat2Erase_EventProvider : DiscFormat2Erase_Event, IDisposable
    {
        private ConnectionPointSinks sinks;

        public DiscFormat2Erase_EventProvider(object source)
        {
            sinks = new ConnectionPointSinks(source, typeof(DDiscFormat2EraseEvents));
        }

        public event DiscFormat2Erase_EventHandler Update
        {
            add { sinks.Advise(value, new DiscFormat2Erase_SinkHelper(value)); }
            remove { sinks.Unadvise(value); }
        }

        public void Dispose()
        {
            sinks.Dispose();
        }
    }

    [ClassInterface(ClassInterfaceType.None)]
    public sealed class DiscFormat2Erase_SinkHelper : DDiscFormat2EraseEvents
    {
        private DiscFormat2Erase_EventHandler handler;

        internal DiscFormat2Erase_SinkHelper(DiscFormat2Erase_EventHandler handler)
        {
            this.handler = handler;
        }

        public void Update(object sender, int elapsedSeconds, int estimatedTotalSeconds)
        {
            handler(sender, elapsedSeconds, estimatedTotalSeconds);
        }
    }

    /// <summary>
    /// The providers the other event faces name (IIMAPI2Interop.cs); nothing subscribes to those events.
    /// </summary>
    internal sealed class DFileSystemImageImport_EventProvider
    {
    }

    internal sealed class DFileSystemImage_EventProvider
    {
    }

    internal sealed class DWriteEngine2_EventProvider
    {
    }
}
