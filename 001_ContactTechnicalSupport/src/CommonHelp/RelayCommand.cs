using System;

namespace ContactTechnicalSupport.CommonHelp
{
    /// <summary>
    /// The framework's command, under the name the view models use.
    /// </summary>
    public class RelayCommand : IXVEVO.SupportFramework.UI.ViewModel.RelayCommand
    {
        public RelayCommand(Action<object> execute) : base(execute)
        {
        }
    }
}
