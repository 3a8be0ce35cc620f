/*
 * Holds two settable strings, an identifier and an error text.
 */
using System.Security.Cryptography.X509Certificates;

namespace AlroRex.Events
{
    public class CertValidationEvent
    {
        public string Identifier { get; set; }

        public string Error { get; set; }

    }
}
