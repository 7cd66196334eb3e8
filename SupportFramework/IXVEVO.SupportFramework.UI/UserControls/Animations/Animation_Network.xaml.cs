using System.Windows.Controls;

namespace IXVEVO.SupportFramework.UI.UserControls.Animations
{
    /// <summary>
    /// Network activity: three dots fading in turn.
    /// </summary>
    public partial class Animation_Network : UserControl
    {
        public Animation_Network()
        {
            InitializeComponent();
        }
    }
}
