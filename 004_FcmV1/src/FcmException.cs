/*
 * Exception type the senders here throw, holding only the caught error's message text.
 */
using System;

namespace FcmV1
{
    public class FcmException : Exception
    {
        public FcmException(string message) : base(message)
        {
        }
    }
}
