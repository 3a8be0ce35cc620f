using System.Collections.Generic;

namespace AlroRex.UI.Services
{
    /// <summary>
    /// Field checks of the settings screens (CalteVan.Services.Validation.ValidationService).
    /// Each returns the error message to show, or null when the value is valid.
    /// </summary>
    public interface IValidationService
    {
        string ValidateRequired<T>(T value, string fieldName = "Field");

        string ValidateRequiredEmailAddresses(string emails, string fieldName = "Email", bool allowMultiple = true);

        string ValidateOptionalEmailAddresses(string emails, string fieldName = "Email");

        string ValidateGuidFormat(string value);

        string ValidateUrl(string url, bool allowEmpty = false);

        string ValidateFolderPath(string path, bool mustExist = false, bool allowEmpty = false);

        string ValidateInteger(string value, string fieldName = "Field");

        string ValidateReturnCode(int? code, IEnumerable<int?> allCodes, string fieldName = "Return code");

        bool IsLikelyGuid(string value);

        string ValidateCategoryName(string name);
    }
}
