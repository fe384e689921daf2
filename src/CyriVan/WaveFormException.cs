/*
 * Exception type that logs itself on construction. Both constructors pass the message, the Error
 * entry type, detail level 0 and the exception's Source to FileLogger.Write2Log.
 */
using System;

namespace CyriVan
{
    public class WaveFormException : Exception
    {
        public WaveFormException(string Message, Exception InnerEx) : base(Message, InnerEx)
        {
            // Log the error
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, Source, Message);
        }

        public WaveFormException(string Message) : base(Message)
        {
            // Log the error
            FileLogger.Write2Log(FileLogger.EntryTypes.Error, 0, Source, Message);
        }
    }
}
