/*
 * Defines a FileNotFoundException subtype whose constructors only forward their arguments to the
 * matching base constructors. The forwarding serialization constructor lets the [Serializable]
 * type be rebuilt from SerializationInfo. Handlers for FileNotFoundException also catch it. The
 * install code throws it when no directive file can be found.
 */
using System;
using System.IO;
using System.Runtime.Serialization;

namespace SetupCustomAction {
    [Serializable]
    public class DEBUGFileNotFoundException : FileNotFoundException {
        public DEBUGFileNotFoundException() {}
        public DEBUGFileNotFoundException(string message):base(message) {}
        public DEBUGFileNotFoundException(string message, Exception innerException):base(message, innerException) {}
        public DEBUGFileNotFoundException(string message, string fileName):base(message, fileName) {}
        public DEBUGFileNotFoundException(string message, string fileName, Exception innerException):base(message, fileName, innerException) {}
        public DEBUGFileNotFoundException(SerializationInfo info, StreamingContext context):base(info,context) {}
    }
}
