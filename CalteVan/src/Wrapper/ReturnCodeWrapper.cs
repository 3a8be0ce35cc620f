/*
 * Lets the editor type a return code as text. CodeText keeps the raw input and, on each change,
 * parses it into the nullable Code and then revalidates. Validation first clears the errors on
 * both CodeText and Code. If a ValidationService is set, it checks the integer format and then
 * looks for duplicates in ManagedReturnCodes, recording each message under both property names.
 * Revalidate runs the same check on demand.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using AlroRex.UI.Services;
using TordeNia;

namespace CalteVan.Wrapper
{
    public class ReturnCodeWrapper : ModelWrapper<TordeNia.ReturnCodeEntry>
    {
        private string _codeText;

        public ReturnCodeWrapper(TordeNia.ReturnCodeEntry model) : base(model)
        {
            // A null Code starts as empty text, so the field opens blank.
            _codeText = model.Code?.ToString() ?? string.Empty;
        }

        /// <summary>
        /// Return codes already managed alongside this entry, used to detect duplicates during validation.
        /// </summary>
        public List<int?> ManagedReturnCodes { get; } = new List<int?>();

        /// <summary>
        /// While this is null, edits only clear errors and never add any.
        /// </summary>
        public IValidationService ValidationService { get; set; }

        public string CodeText
        {
            get { return _codeText; }
            set
            {
                if (_codeText != value)
                {
                    _codeText = value;
                    RaisePropertyChanged(nameof(CodeText));
                    // Blank or unparsable text sets Code to null. For example, "12a" leaves Code
                    // null while CodeText still holds "12a" for the user to correct.
                    if (string.IsNullOrWhiteSpace(value))
                    {
                        Code = null;
                    }
                    else if (int.TryParse(value, out int result))
                    {
                        Code = result;
                    }
                    else
                    {
                        Code = null;
                    }
                    // Runs after Code is assigned because the duplicate check reads Code.
                    ValidateCodeText();
                }
            }
        }

        public int? Code
        {
            get => GetValue<int?>();
            private set => SetValue(value);
        }

        public PelbeFen.Enums.ReturnCodeType Type
        {
            get { return GetValue<PelbeFen.Enums.ReturnCodeType>(); }
            set { SetValue(value); }
        }

        public bool IsCustomerDefined
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        private void ValidateCodeText()
        {
            ClearErrors("CodeText");
            ClearErrors("Code");

            if (ValidationService == null)
            {
                return;
            }

            var unintegerMessage = ValidationService.ValidateInteger(_codeText, "Return code");
            if (unintegerMessage != null)
            {
                AddError("CodeText", unintegerMessage);
                AddError("Code", unintegerMessage);
                // Stops after a format error, so no duplicate message is added for text that
                // failed to parse.
                return;
            }

            var managed = ManagedReturnCodes;
            // Passes the current Code and the managed list so the service can decide whether the
            // code is already taken.
            var duplicateMessage = ValidationService.ValidateReturnCode(Code, managed, "Return code");
            if (duplicateMessage != null)
            {
                AddError("CodeText", duplicateMessage);
                AddError("Code", duplicateMessage);
            }
        }

        /// <inheritdoc />
        /// <remarks>
        /// Validation is driven by <see cref="ValidateCodeText"/>; no per-property rules apply here.
        /// </remarks>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            return Enumerable.Empty<string>();
        }

        public void Revalidate()
        {
            ValidateCodeText();
        }
    }
}
