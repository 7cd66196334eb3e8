using System.Collections.Generic;

namespace IXVEVO.SupportFramework.GARRIRAReporting
{
    /// <summary>
    /// The values of one usage report, in the order they were added.
    /// </summary>
    public class ApplicationData
    {
        internal List<_Property> properties = new List<_Property>();

        public void addProperty(_Property property)
        {
            properties.Add(property);
        }
    }
}
