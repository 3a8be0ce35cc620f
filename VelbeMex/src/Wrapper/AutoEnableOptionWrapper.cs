/*
 * Exposes five properties of an auto-enable option model for data binding, each read and written
 * by name through the ModelWrapper base. A setter writes straight into the wrapped model, raises a
 * change notification and runs validation. No custom rules are added, so only data annotations on
 * the model can produce errors.
 */
using CydeVex;

namespace VelbeMex.Wrapper
{
    public class AutoEnableOptionWrapper : ModelWrapper<Model.AutoEnableOption>
    {
        #region Public Properties

        public string ComboboxDisplay
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public bool Enabled
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public string Option
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public bool OptionAvailable
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }                

        public string OptionDescription
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        #endregion Public Properties     
                
        #region Constructor
       
        public AutoEnableOptionWrapper(Model.AutoEnableOption model) : base(model)
        {

        }

        #endregion Constructor
    }

}
