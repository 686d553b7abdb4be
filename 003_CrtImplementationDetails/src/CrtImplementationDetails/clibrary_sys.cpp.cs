/*
 * Defines the exceptions for a C++ module that fails to load, and a single stack of cleanup
 * handlers that run at unload. ModuleLoadExceptionHandlerException adds a second, nested exception
 * that survives serialization and appears in ToString. The static constructor creates the shared
 * lock first and then the one ModuleUninitializer, which subscribes itself to DomainUnload and
 * ProcessExit. AddHandler pushes handlers under that lock, and SingletonDomainUnload invokes them
 * under the same lock.
 */
using System;
using System.Collections;

namespace CrtImplementationDetails
{
    [Serializable]
    internal class ModuleLoadException : Exception
    {
        public const string Nested = "A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n";
        //
        // Constructors
        //
        protected ModuleLoadException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
        }

        public ModuleLoadException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public ModuleLoadException(string message) : base(message)
        {
        }
    }
}

namespace CrtImplementationDetails
{
    [Serializable]
    internal class ModuleLoadExceptionHandlerException : ModuleLoadException
    {
        /// <summary>
        /// Placeholders: {0} exception type, {1} message, {2} inner (primary) exception text, {3}
        /// nested exception text, each framed by start and end marker lines.
        /// </summary>
        private const string formatString = "\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n";
        private Exception nestedException;

        //
        // Constructors
        //

        protected ModuleLoadExceptionHandlerException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
            // Reads the key that GetObjectData writes. SerializationInfo.GetValue throws when the
            // key is missing, so both names must change together.
            NestedException = (Exception)info.GetValue("NestedException", typeof(Exception));
            GC.KeepAlive(this);
        }

        public ModuleLoadExceptionHandlerException(string message, Exception innerException, Exception nestedException) : base(message, innerException)
        {
            NestedException = nestedException;
        }

        //
        // Public Instance Properties
        //

        public Exception NestedException
        {
            get
            {
                return nestedException;
            }
            set
            {
                nestedException = value;
            }
        }

        //
        // Public Instance Methods
        //

        public override string ToString()
        {
            string lNested;
            string lInner;
            // A null inner or nested exception becomes an empty string, so its markers still print
            // with nothing between them. For example, with no inner exception the primary section
            // is just its two marker lines.
            if (InnerException != null)
            {
                lInner = InnerException.ToString();
            }
            else
            {
                lInner = string.Empty;
            }
            if (NestedException != null)
            {
                lNested = NestedException.ToString();
            }
            else
            {
                lNested = string.Empty;
            }
            object[] lArgs = new object[4]
            {
                GetType(),
                Message != null ? Message : string.Empty,
                lInner != null ? lInner : string.Empty,
                lNested != null ? lNested : string.Empty
            };
            string lResult = string.Format(formatString, lArgs);
            GC.KeepAlive(this);
            return lResult;
        }

        [System.Security.SecurityCritical]
        public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        {
            base.GetObjectData(info, context);
            // Uses the same key the serialization constructor reads, declared as Exception so any
            // derived exception can be stored.
            info.AddValue("NestedException", NestedException, typeof(Exception));
            GC.KeepAlive(this);
        }
    }
}

namespace CrtImplementationDetails
{
    /// <summary>
    /// Holds EventHandler delegates and enumerates them last-in-first-out: add A then B, and B runs
    /// first.
    /// </summary>
    internal class ModuleUninitializer : System.Collections.Stack
    {
        private static object @lock;
        internal static ModuleUninitializer _ModuleUninitializer;

        [System.Security.SecuritySafeCritical]
        internal void AddHandler(EventHandler handler)
        {
            // Monitor.Enter sets lLockTaken only once the lock is held, so the finally block
            // releases only a lock that was acquired.
            bool lLockTaken = false;
            System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
                System.Threading.Monitor.Enter(@lock, ref lLockTaken);
                // Prepares the handler for a constrained execution region before it is stored, so
                // it can be invoked on the unload path.
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareDelegate(handler);
                Push(handler);
            }
            finally
            {
                if (lLockTaken)
                {
                    System.Threading.Monitor.Exit(@lock);
                }
            }
        }

        [System.Security.SecurityCritical]
        static ModuleUninitializer()
        {
            // Must run before the singleton is built, because the instance constructor wires up a
            // handler that enters this lock.
            @lock = new Object();
            _ModuleUninitializer = new ModuleUninitializer();
        }

        [System.Security.SecuritySafeCritical]
        private ModuleUninitializer()
        {
            EventHandler lHandler = new System.EventHandler(SingletonDomainUnload);
            // One delegate is attached to both events. Handlers are never popped, so each raise
            // runs every stored handler.
            AppDomain.CurrentDomain.DomainUnload += lHandler;
            AppDomain.CurrentDomain.ProcessExit += lHandler;
        }

        [System.Runtime.ConstrainedExecution.PrePrepareMethod]
        [System.Security.SecurityCritical]
        private void SingletonDomainUnload(object source, EventArgs arguments)
        {
            bool lLockTaken = false;
            System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
                System.Threading.Monitor.Enter(@lock, ref lLockTaken);
                // The walk holds the lock, so AddHandler calls on other threads wait until all
                // handlers finish. An exception from one handler skips the rest, but both finally
                // blocks still run.
                IEnumerator lEnumerator = GetEnumerator();
                try
                {
                    while (lEnumerator.MoveNext())
                    {
                        ((EventHandler)lEnumerator.Current).Invoke(source, arguments);
                    }
                }
                finally
                {
                    // The enumerator is disposed only if it implements IDisposable.
                    IDisposable lDisposable = lEnumerator as IDisposable;
                    if (!ReferenceEquals(lDisposable, null))
                    {
                        lDisposable.Dispose();
                    }
                }
            }
            finally
            {
                if (lLockTaken)
                {
                    System.Threading.Monitor.Exit(@lock);
                }
            }
        }
    }
}
