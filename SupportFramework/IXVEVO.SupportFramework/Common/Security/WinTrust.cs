using System;
using System.Runtime.InteropServices;

namespace IXVEVO.SupportFramework.Common.Security
{
    /// <summary>
    /// Authenticode check of a file through the Windows trust provider (wintrust.dll WinVerifyTrust), with the
    /// enums of WinVerifyTrust.cs. Under Mono, IXVEVO.SupportFramework.dll.config maps wintrust.dll to the
    /// stand-in of stubs/wintrust.
    /// </summary>
    public static class WinTrust
    {
        private static readonly IntPtr INVALID_HANDLE_VALUE = new IntPtr(-1);
        private const string WINTRUST_ACTION_GENERIC_VERIFY_V2 = "{00AAC56B-CD44-11d0-8CC2-00C04FC295EE}";

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private class WinTrustFileInfo
        {
            UInt32 StructSize = (UInt32)Marshal.SizeOf(typeof(WinTrustFileInfo));
            [MarshalAs(UnmanagedType.LPWStr)] string FilePath;
            IntPtr hFile = IntPtr.Zero;
            IntPtr pgKnownSubject = IntPtr.Zero;

            public WinTrustFileInfo(string filePath)
            {
                FilePath = filePath;
            }
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private class WinTrustData
        {
            UInt32 StructSize = (UInt32)Marshal.SizeOf(typeof(WinTrustData));
            IntPtr PolicyCallbackData = IntPtr.Zero;
            IntPtr SIPClientData = IntPtr.Zero;
            WinTrustDataUIChoice UIChoice = WinTrustDataUIChoice.None;
            WinTrustDataRevocationChecks RevocationChecks = WinTrustDataRevocationChecks.None;
            WinTrustDataChoice UnionChoice = WinTrustDataChoice.File;
            IntPtr FileInfoPtr;
            WinTrustDataStateAction StateAction = WinTrustDataStateAction.Ignore;
            IntPtr StateData = IntPtr.Zero;
            [MarshalAs(UnmanagedType.LPWStr)] string URLReference = null;
            UInt32 ProvFlags = 0;
            WinTrustDataUIContext UIContext = WinTrustDataUIContext.Execute;

            public WinTrustData(IntPtr fileInfo)
            {
                FileInfoPtr = fileInfo;
            }
        }

        [DllImport("wintrust.dll", ExactSpelling = true, SetLastError = false, CharSet = CharSet.Unicode)]
        private static extern WinVerifyTrustResult WinVerifyTrust([In] IntPtr hwnd, [In] [MarshalAs(UnmanagedType.LPStruct)] Guid pgActionID, [In] WinTrustData pWVTData);

        /// <summary>
        /// True when the trust provider accepts the file's embedded signature.
        /// </summary>
        public static bool VerifyEmbeddedSignature(string fileName)
        {
            IntPtr fileInfo = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(WinTrustFileInfo)));
            try
            {
                Marshal.StructureToPtr(new WinTrustFileInfo(fileName), fileInfo, false);
                WinVerifyTrustResult result = WinVerifyTrust(INVALID_HANDLE_VALUE, new Guid(WINTRUST_ACTION_GENERIC_VERIFY_V2), new WinTrustData(fileInfo));
                return result == WinVerifyTrustResult.Success;
            }
            finally
            {
                Marshal.DestroyStructure(fileInfo, typeof(WinTrustFileInfo));
                Marshal.FreeCoTaskMem(fileInfo);
            }
        }
    }
}
