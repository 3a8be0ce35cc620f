/*
 * Exposes a ConfigMgr collection's ID, name and member count for binding; each property reads and
 * writes the model property of the same name through the ModelWrapper base, which notifies and
 * validates on every set.
 */
using TordeNia.ConfigMgr;

namespace VelbeMex.Wrapper
{
    public class ConfigMgrCollectionWrapper : ModelWrapper<ConfigMgrCollection>
    {
        #region Public Properties

        public string CollectionID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CollectionName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }        

        public int MemberCount
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        #endregion Public Properties     
                
        #region Constructor
       
        public ConfigMgrCollectionWrapper(ConfigMgrCollection model) : base(model)
        {

        }

        #endregion Constructor
    }
}
