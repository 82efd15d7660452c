/*
 * Nests exception types inside one container class, so callers refer to them as
 * CustomExceptions.X. Each type adds no fields beyond its message, which lets catch blocks tell
 * apart source, destination, OST-file and synchronization failures by type alone.
 */
using System;

namespace JaldaRel.PstBackup.Data
{
    public class CustomExceptions
    {
        public class SourceNotAvailableException : Exception
        {
            public SourceNotAvailableException(string message) : base(message)
            {

            }
        }
        
        /// <summary>
        /// The three OST exceptions share their names with the CurruptOst, LockedOst and
        /// LoadOstFail members of OstToPstNotifyPanelError.
        /// </summary>
        public class CorruptOstException : Exception
        {
            public CorruptOstException(string message) : base(message)
            {

            }
        }

        public class LockedOstException : Exception
        {
            public LockedOstException(string message) : base(message)
            {

            }
        }

        public class LoadOstException : Exception
        {
            public LoadOstException(string message) : base(message)
            {

            }
        }

        public class DestinationNotAvailableException : Exception
        {
            public DestinationNotAvailableException(string message) : base(message)
            {

            }
        }

        /// <summary>
        /// Unlike the other types, this one also has a parameterless constructor and one that takes
        /// an inner exception, so a caught error can be wrapped with its original stack kept.
        /// </summary>
        public class SynchronizationException : Exception
        {
            public SynchronizationException() { }

            public SynchronizationException(string message) : base(message) { }

            public SynchronizationException(string message, Exception innerException) : base(message, innerException) { }
        }

    }
}
