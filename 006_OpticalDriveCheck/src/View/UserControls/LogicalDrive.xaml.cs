namespace OpticalDriveCheck.View.UserControls
{
	using System.Windows.Controls;

	/// <summary>
	/// LogicalDrive.xaml 的交互逻辑
	/// </summary>
	public partial class LogicalDrive : UserControl
	{
		/// <summary>
		/// Initializes a new instance of LogicalDrive
		/// </summary>
		public LogicalDrive()
		{
			// Loads the XAML layout; child elements are null until this call completes.
			InitializeComponent();
		}
	}
}
