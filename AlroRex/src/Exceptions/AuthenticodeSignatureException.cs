/*
 * Exception whose Message is only the text given to its constructor; the parameterless constructor
 * leaves Message as an empty string.
 */
using System;

namespace AlroRex.Exceptions
{
    public class AuthenticodeSignatureException : Exception
    {
        private readonly string _message = string.Empty;

        public AuthenticodeSignatureException()
        { }

        public AuthenticodeSignatureException(string message)
        {
            this._message = message;
        }

        public override string Message => this._message;
    }
}
