/*
 * Builds the grid of check and stop icons that shows which disc types the selected optical drive
 * supports. On construction it reads the shared diagnostics object from application properties and
 * asks the selected drive to check its supported media. It then maps each Blu-ray, DVD and CD
 * profile to a pair of ImageSource properties, suffixed 1 and 2, that the view binds to. The
 * setters raise no change notification, so every value is assigned inside the constructor, before
 * the view reads them.
 */
using System;
using OpticalDriveCheck.Resource;
using OpticalDriveCheck.View;
using System.Windows;
using IXVEVO.SupportFramework.UI;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using System.Windows.Media;

namespace OpticalDriveCheck.ViewModel
{
    public class SupportedTypesVM : ViewModelBase
    {
        /// <summary>
        /// Field initializers run before this body, so testDiag is already taken from application
        /// properties when fillSupportedMedia runs.
        /// </summary>
        public SupportedTypesVM()
        {
            fillSupportedMedia();
        }

        #region Properties

        /// <summary>
        /// Read when the view model is created, so it relies on App having stored the "csSettings"
        /// key at startup.
        /// </summary>
        private Model.csSettings HCSettings = (Model.csSettings)System.Windows.Application.Current.Properties["csSettings"];

        /// <summary>
        /// The shared diagnostics object supplies DriveSelected and ODDDrivesTest, which
        /// fillSupportedMedia uses below.
        /// </summary>
        private Model.csODDDiags testDiag = (Model.csODDDiags)System.Windows.Application.Current.Properties["ODDDiags"];

        /// <summary>
        /// Each ImageSource starts null, so a bound view shows nothing until fillSupportedMedia
        /// assigns an icon; with no drive selected, they all stay null.
        /// </summary>
        private ImageSource bluray01 = null;
        public ImageSource Bluray01
        {
            get { return bluray01; }
            set { bluray01 = value; }
        }

        private ImageSource bluray02 = null;
        public ImageSource Bluray02
        {
            get { return bluray02; }
            set { bluray02 = value; }
        }

        private ImageSource bluray11 = null;
        public ImageSource Bluray11
        {
            get { return bluray11; }
            set { bluray11 = value; }
        }

        private ImageSource bluray12 = null;
        public ImageSource Bluray12
        {
            get { return bluray12; }
            set { bluray12 = value; }
        }

        private ImageSource bluray21 = null;
        public ImageSource Bluray21
        {
            get { return bluray21; }
            set { bluray21 = value; }
        }

        private ImageSource bluray22 = null;
        public ImageSource Bluray22
        {
            get { return bluray22; }
            set { bluray22 = value; }
        }

        /// <summary>
        /// DVD rows follow the same pairing: Dvd0x is DVD-ROM, then one pair per recordable or
        /// rewritable profile, up to Dvd7x for DVD-RAM.
        /// </summary>
        private ImageSource dvd01 = null;
        public ImageSource Dvd01
        {
            get { return dvd01; }
            set { dvd01 = value; }
        }
        private ImageSource dvd02 = null;
        public ImageSource Dvd02
        {
            get { return dvd02; }
            set { dvd02 = value; }
        }

        private ImageSource dvd11 = null;
        public ImageSource Dvd11
        {
            get { return dvd11; }
            set { dvd11 = value; }
        }

        private ImageSource dvd12 = null;
        public ImageSource Dvd12
        {
            get { return dvd12; }
            set { dvd12 = value; }
        }

        private ImageSource dvd21 = null;
        public ImageSource Dvd21
        {
            get { return dvd21; }
            set { dvd21 = value; }
        }

        private ImageSource dvd22 = null;
        public ImageSource Dvd22
        {
            get { return dvd22; }
            set { dvd22 = value; }
        }

        private ImageSource dvd31 = null;
        public ImageSource Dvd31
        {
            get { return dvd31; }
            set { dvd31 = value; }
        }

        private ImageSource dvd32 = null;
        public ImageSource Dvd32
        {
            get { return dvd32; }
            set { dvd32 = value; }
        }

        private ImageSource dvd41 = null;
        public ImageSource Dvd41
        {
            get { return dvd41; }
            set { dvd41 = value; }
        }

        private ImageSource dvd42 = null;
        public ImageSource Dvd42
        {
            get { return dvd42; }
            set { dvd42 = value; }
        }

        private ImageSource dvd51 = null;
        public ImageSource Dvd51
        {
            get { return dvd51; }
            set { dvd51 = value; }
        }

        private ImageSource dvd52 = null;
        public ImageSource Dvd52
        {
            get { return dvd52; }
            set { dvd52 = value; }
        }

        private ImageSource dvd61 = null;
        public ImageSource Dvd61
        {
            get { return dvd61; }
            set { dvd61 = value; }
        }

        private ImageSource dvd62 = null;
        public ImageSource Dvd62
        {
            get { return dvd62; }
            set { dvd62 = value; }
        }

        private ImageSource dvd71 = null;
        public ImageSource Dvd71
        {
            get { return dvd71; }
            set { dvd71 = value; }
        }

        private ImageSource dvd72 = null;
        public ImageSource Dvd72
        {
            get { return dvd72; }
            set { dvd72 = value; }
        }

        /// <summary>
        /// CD rows: Cd0x for CD-ROM, Cd1x for CD-R and Cd2x for CD-RW.
        /// </summary>
        private ImageSource cd01 = null;
        public ImageSource Cd01
        {
            get { return cd01; }
            set { cd01 = value; }
        }

        private ImageSource cd02 = null;
        public ImageSource Cd02
        {
            get { return cd02; }
            set { cd02 = value; }
        }

        private ImageSource cd11 = null;
        public ImageSource Cd11
        {
            get { return cd11; }
            set { cd11 = value; }
        }

        private ImageSource cd12 = null;
        public ImageSource Cd12
        {
            get { return cd12; }
            set { cd12 = value; }
        }

        private ImageSource cd21 = null;
        public ImageSource Cd21
        {
            get { return cd21; }
            set { cd21 = value; }
        }

        private ImageSource cd22 = null;
        public ImageSource Cd22
        {
            get { return cd22; }
            set { cd22 = value; }
        }
        #endregion

        #region Methods
        private void fillSupportedMedia()
        {
            Model.csODDDiags.ODDInfo currentDrive = null;
            // Both bitmaps are created once and shared by every property; %20 in the pack URIs
            // encodes the spaces in the resource file names.
            ImageSource imgCheck = new System.Windows.Media.Imaging.BitmapImage(new Uri(@"pack://application:,,,/ImageLibrary/Action%20-%20OK.png", UriKind.RelativeOrAbsolute));
            ImageSource imgError = new System.Windows.Media.Imaging.BitmapImage(new Uri(@"pack://application:,,,/ImageLibrary/Glyphs%20-%20Stop_dark.png", UriKind.RelativeOrAbsolute));

            // uint.MaxValue marks that no drive is selected; in that case nothing is assigned and
            // every icon stays null.
            if (testDiag.DriveSelected != uint.MaxValue)
            {
                // DriveSelected is used directly as the index into ODDDrivesTest, so it must be in
                // range whenever it is not uint.MaxValue.
                currentDrive = testDiag.ODDDrivesTest[testDiag.DriveSelected];
                // Runs before every SupportMediaArray lookup below. Those lookups index the array
                // by SCSI_PROFILE_TYPE cast to int, so the array must reach the largest profile
                // value used.
                currentDrive.CheckMediaSupported();
                //BlueRay
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.BD_ROM])
                    Bluray01 = imgCheck;
                else
                    Bluray01 = imgError;
                // The second column of a read-only row is set to the stop icon unconditionally,
                // whatever the drive reports.
                Bluray02 = imgError;
                // For recordable types, one flag sets both columns, so the pair always shows the
                // same icon; a drive without BD-R sequential support gets stop icons in both
                // Bluray11 and Bluray12.
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.BD_R_SEQUENTIAL])
                {
                    Bluray11 = imgCheck;
                    Bluray12 = imgCheck;
                }
                else
                {
                    Bluray11 = imgError;
                    Bluray12 = imgError;
                }
                // BD-RE works the same way, setting both Bluray21 and Bluray22 from a single
                // profile.
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.BD_RE])
                {
                    Bluray21 = imgCheck;
                    Bluray22 = imgCheck;
                }
                else
                {
                    Bluray21 = imgError;
                    Bluray22 = imgError;
                }
                //DVD
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_ROM])
                    Dvd01 = imgCheck;
                else
                    Dvd01 = imgError;
                // Same rule as Bluray02: the second column of the DVD-ROM row is always the stop
                // icon.
                Dvd02 = imgError;
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_MINUS_R])
                {
                    Dvd11 = imgCheck;
                    Dvd12 = imgCheck;
                }
                else
                {
                    Dvd11 = imgError;
                    Dvd12 = imgError;
                }
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_PLUS_R])
                {
                    Dvd21 = imgCheck;
                    Dvd22 = imgCheck;

                }
                else
                {
                    Dvd21 = imgError;
                    Dvd22 = imgError;
                }
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_MINUS_RW])
                {
                    Dvd31 = imgCheck;
                    Dvd32 = imgCheck;
                }
                else
                {
                    Dvd31 = imgError;
                    Dvd32 = imgError;
                }
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_PLUS_RW])
                {
                    Dvd41 = imgCheck;
                    Dvd42 = imgCheck;
                }
                else
                {
                    Dvd41 = imgError;
                    Dvd42 = imgError;
                }
                // Dual-layer DVD-R and double-layer DVD+R are separate profiles with their own
                // rows, Dvd5x and Dvd6x.
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_MINUS_R_DUAL_LAYER])
                {
                    Dvd51 = imgCheck;
                    Dvd52 = imgCheck;
                }
                else
                {
                    Dvd51 = imgError;
                    Dvd52 = imgError;
                }
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_PLUS_R_DOUBLE_LAYER])
                {
                    Dvd61 = imgCheck;
                    Dvd62 = imgCheck;
                }
                else
                {
                    Dvd61 = imgError;
                    Dvd62 = imgError;
                }
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.DVD_RAM])
                {
                    Dvd71 = imgCheck;
                    Dvd72 = imgCheck;
                }
                else
                {
                    Dvd71 = imgError;
                    Dvd72 = imgError;
                }

                //CD
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.CDROM])
                    Cd01 = imgCheck;
                else
                    Cd01 = imgError;
                // Likewise fixed to the stop icon for the CD-ROM row.
                Cd02 = imgError;
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.CD_R])
                {
                    Cd11 = imgCheck;
                    Cd12 = imgCheck;
                }
                else
                {
                    Cd11 = imgError;
                    Cd12 = imgError;
                }
                // This is the last row; after it, all 28 image properties hold either the check
                // icon or the stop icon.
                if (currentDrive.SupportMediaArray[(int)SCSI_PROFILE_TYPE.CD_RW])
                {
                    Cd21 = imgCheck;
                    Cd22 = imgCheck;
                }
                else
                {
                    Cd21 = imgError;
                    Cd22 = imgError;
                }
            }
        }

        #endregion
    }
}
