namespace OpticalDriveCheck.Resource
{
    /// <summary>
    /// The media rows of the supported types table, as MMC profile numbers: the same values as
    /// IMAPI_PROFILE_TYPE, which indexes ODDInfo.SupportMediaArray.
    /// </summary>
    public enum SCSI_PROFILE_TYPE
    {
        CDROM = 0x08,
        CD_R = 0x09,
        CD_RW = 0x0A,
        DVD_ROM = 0x10,
        DVD_MINUS_R = 0x11,
        DVD_RAM = 0x12,
        DVD_MINUS_RW = 0x13,
        DVD_MINUS_R_DUAL_LAYER = 0x15,
        DVD_PLUS_RW = 0x1A,
        DVD_PLUS_R = 0x1B,
        DVD_PLUS_R_DOUBLE_LAYER = 0x2B,
        BD_ROM = 0x40,
        BD_R_SEQUENTIAL = 0x41,
        BD_RE = 0x43
    }
}
