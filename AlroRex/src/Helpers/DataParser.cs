/*
 * Converts an arbitrary object into a requested type T, returning default(T) instead of throwing
 * when the value is null, empty, unparsable or of an unsupported target type. Only int, DateTime
 * and bool (and their nullable forms) are parsed from the value's text. string and one config type
 * are only cast, not converted. Failures of the unsupported-type kind are logged through the
 * optional logger.
 */
using System;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    public class DataParser
    {
        /// <summary>
        /// May be null; every use goes through the null-conditional operator, so parsing works
        /// without a logger.
        /// </summary>
        private readonly VelverenLogger _parsingLogger;

        public DataParser(VelverenLogger logger = null)
        {
            _parsingLogger = logger;
        }

        /// <summary>
        /// Trace for T = int and value "abc": int.TryParse fails and control falls through the
        /// DateTime, bool and string checks to the throw below, which the catch turns into a log
        /// entry and default(T), here 0.
        /// </summary>
        public T TryParse<T>(object value)
        {
            try
            {
                var type = typeof(T);

                // Handle null or empty values
                if (value == null || value.ToString() == string.Empty)
                {
                    // For plain int or bool this is 0 or false, so an empty input looks the same
                    // as a parsed zero or false; a nullable T gets null.
                    return default(T);
                }

                // Get the underlying type if the value is nullable
                var effectiveType = Nullable.GetUnderlyingType(type) ?? type;

                // Handle int
                if (effectiveType == typeof(int) && int.TryParse(value.ToString(), out var intResult))
                    return (T)(object)intResult;

                // Handle DateTime
                if (effectiveType == typeof(DateTime))
                {
                    // Every path inside this branch returns, so a DateTime target never reaches
                    // the later checks.
                    var dateString = value.ToString();
                    
                    // Try parsing with current culture first
                    if (DateTime.TryParse(dateString, System.Globalization.CultureInfo.CurrentCulture, 
                        System.Globalization.DateTimeStyles.None, out var dateResult))
                    {
                        // Validate minimum date for SQL Server compatibility (1753-01-01)
                        if (dateResult < new DateTime(1753, 1, 1))
                            return default(T);
                        return (T)(object)dateResult;
                    }
                    
                    // Fallback: Try common approaches including consolidated format list
                    var consolidatedFormats = new[] 
                    { 
                        "MM/dd/yyyy", "M/d/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy HH:mm:ss",
                        "dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy", "d-M-yyyy", "dd/MM/yyyy HH:mm:ss", "dd-MM-yyyy HH:mm:ss",
                        "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss"
                    };
                    
                    // Tried only when the culture-aware parse fails; exact formats with the
                    // invariant culture accept day-first and ISO-style strings regardless of
                    // machine settings.
                    if (DateTime.TryParseExact(dateString, consolidatedFormats, 
                        System.Globalization.CultureInfo.InvariantCulture, 
                        System.Globalization.DateTimeStyles.None, out var result))
                    {
                        // Validate minimum date for SQL Server compatibility (1753-01-01)
                        if (result < new DateTime(1753, 1, 1))
                            return default(T);
                        return (T)(object)result;
                    }
                    
                    // An unparsable date returns default without logging, unlike an unsupported
                    // type.
                    return default(T);
                }

                // Handle bool
                if (effectiveType == typeof(bool) && bool.TryParse(value.ToString(), out var boolResult))
                    return (T)(object)boolResult;

                // Handle string or other types
                if (effectiveType == typeof(string)) return (T)value;
                // A direct cast with no conversion: a value of another runtime type throws
                // InvalidCastException, which the first catch logs before returning default.
                if (effectiveType == typeof(TordeNia.ConfigMgr.SMS_SDMPackageLocalizedData))
                    return (T)value;

                // Reached for unsupported types and for int or bool text that failed to parse.
                throw new InvalidCastException($"Unsupported type: {typeof(T)}");
            }
            catch (InvalidCastException ex)
            {
                _parsingLogger?.LogException($"while parsing value: {value}", ex, "");
                return default(T);
            }
            catch (Exception ex)
            {
                _parsingLogger?.LogException($"while parsing value: {value}", ex, "");
                return default(T);
            }
        }
    }
}
