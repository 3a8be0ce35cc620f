/*
 * Holds an AppManWrapper together with a dictionary of named property values.
 */
using System.Collections.Generic;
using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;

namespace AlroRex.ConfigMgr
{
    public class AppManWrapperIncProperties
    {
        public AppManWrapper _appManWrapper { get; set; }
        public Dictionary<string, object>  _propertyList { get; set; }
    }
}
