using System;

namespace IXVEVO.SupportFramework.Common.Security
{
    /// <summary>
    /// Enum with all the actions that can be taken during the WinVerifyTrust method.
    /// </summary>
    internal enum WinTrustDataUIContext : uint
    {
        Execute = 0,
        Install = 1
    }

    /// <summary>
    /// Enum with all the states for the WinVerifyTrust method.
    /// </summary>
    internal enum WinTrustDataStateAction : uint
    {
        /// <summary>
        /// These values are passed to native WinVerifyTrust as the state action field, so they must
        /// match the Windows constants exactly and must never be renumbered.
        /// </summary>
        Ignore = 0x00000000,

        /// <summary>
        /// A call made with Verify keeps state data open; a later call with Close is needed to
        /// release it.
        /// </summary>
        Verify = 0x00000001,

        Close = 0x00000002,

        AutoCache = 0x00000003,

        AutoCacheFlush = 0x00000004
    }

    /// <summary>
    /// Enum with the result codes of the WinVerifyTrust method.
    /// </summary>
    internal enum WinVerifyTrustResult : uint
    {
        /// <summary>
        /// Only zero means the signature checked out. Windows can return other failure codes not
        /// listed here, so a cast result may match no member.
        /// </summary>
        Success = 0,

        ProviderUnknown = 0x800B0001,

        ActionUnknown = 0x800B0002,

        SubjectFormUnknown = 0x800B0003,

        SubjectNotTrusted = 0x800B0004
    }

    /// <summary>
    /// Enum with options for WinVerifyTrust revocation checks.
    /// </summary>
    internal enum WinTrustDataRevocationChecks : uint
    {
        None = 0x00000000,

        /// <summary>
        /// Checks every certificate in the chain for revocation, which can require network access.
        /// </summary>
        WholeChain = 0x00000001
    }

    /// <summary>
    /// Enum with options for what kind of catalog/file information to obtain for the WinVerifyTrust method.
    /// </summary>
    internal enum WinTrustDataChoice : uint
    {
        /// <summary>
        /// The numbering starts at one to match the native union selector.
        /// </summary>
        File = 1,
        Catalog = 2,
        Blob = 3,
        Signer = 4,
        Certificate = 5
    }

    /// <summary>
    /// Enum for the different UI viewing options of the WinVerifyTrust method.
    /// </summary>
    internal enum WinTrustDataUIChoice : uint
    {
        /// <summary>
        /// Displays all error dialog boxes.
        /// </summary>
        All = 1,

        /// <summary>
        /// Do not display any user interface.
        /// </summary>
        None = 2,

        /// <summary>
        /// Display no UI if the failure is “bad,” but displays a dialog box when the failure is “good, but unsigned or of unknown authorship”.
        /// </summary>
        NoBad = 3,

        /// <summary>
        /// Display no UI if the failure is because the certificate has expired, or is otherwise not valid (for example, if the file’s signature is correct but the certificate itself was not valid),
        /// but display the error dialog box if the issue is something else.
        /// </summary>
        NoGood = 4
    }
}
