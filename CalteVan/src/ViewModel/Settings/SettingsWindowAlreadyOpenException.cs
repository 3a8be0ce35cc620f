/*
 * Declares an InvalidOperationException subtype whose single constructor just passes its message
 * to the base class.
 */
using System;

namespace CalteVan.ViewModel.Settings
{
    public class SettingsWindowAlreadyOpenException : InvalidOperationException
    {
        public SettingsWindowAlreadyOpenException(string message) : base(message)
        {
        }
    }
}
