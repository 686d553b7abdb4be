// Stand-in for the radio flashing library's common part (FZapIICommonLibrary.dll): the platform the
// tool names and the exception the flashing processor (MainProcessor.dll) throws.
using System;

namespace MotorolaSolutions.SubscriberTools.FZapIICommonLibrary
{
    public enum Platform { Max7_Unpatched }

    public class FZapExceptionClass : Exception
    {
        public int ErrorCode;
        public FZapExceptionClass(int errorCode, string message) : base(message) { ErrorCode = errorCode; }
    }
}
