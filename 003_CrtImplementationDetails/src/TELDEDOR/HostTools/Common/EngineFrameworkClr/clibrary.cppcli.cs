/*
 * Turns engine status, progress and debug reports into .NET events. OnStatus, OnProgress and
 * OnDebug take a level and a native string pointer (or a short for progress), convert the text to
 * a managed string, wrap it in StatusEventArgs, ProgressEventArgs or DebugEventArgs, and raise it
 * to subscribers. The static Status* and Debug* helpers build text with string.Format and pass it
 * to NotifyStatus or EmitDebugMessage. They skip all work while mInDesignMode is set, and the
 * debug helpers also require InDebugMode. Dispose frees the native handler held in mpUnmanaged.
 * The DebugLevel, Group and StatusLevel enums supply the levels and group numbers.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// Level is typed as System.Enum, so the StatusLevel passed by OnStatus is boxed and
    /// subscribers must cast it back.
    /// </summary>
    public class StatusEventArgs : EventArgs
    {
        public Enum Level;
        public string Message;

        public StatusEventArgs(Enum aLevel, string aMessage)
        {
            this.Level = aLevel;
            this.Message = aMessage;
        }
    }
}

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// Value is the short given to OnProgress, passed on with no scaling, clamping or range check.
    /// </summary>
    public class ProgressEventArgs : EventArgs
    {
        public short Value;

        public ProgressEventArgs(short aValue)
        {
            this.Value = aValue;
        }
    }
}

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// Shaped like StatusEventArgs, but filled only by OnDebug, with a boxed DebugLevel.
    /// </summary>
    public class DebugEventArgs : EventArgs
    {
        public Enum Level;
        public string Message;

        public DebugEventArgs(Enum aLevel, string aMessage)
        {
            this.Level = aLevel;
            this.Message = aMessage;
        }
    }
}

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    public partial class MessageHandler : IDisposable
    {
        /// <summary>
        /// While true, each On*, Status*, Debug* and NotifyDebug method returns before formatting
        /// or raising anything. Because the field is static, it covers every instance.
        /// </summary>
        private static bool mInDesignMode = false;

        private unsafe CUnmanagedEngineObserver* mpEngineObserver;
        /// <summary>
        /// Native handler owned by this instance. Cleanup frees it and then sets the field to null.
        /// </summary>
        private unsafe CUnmanagedMessageHandler* mpUnmanaged;
        /// <summary>
        /// Because this is static, PreParseError returns the same value on every instance.
        /// </summary>
        private static string mPreParseError = null;

        public string PreParseError { get { return mPreParseError; } }

        /// <summary>
        /// Copies the pointer to a local, tears down the native object and clears the field. A
        /// second call finds null and does nothing, so Dispose can be repeated without harm.
        /// </summary>
        private unsafe void Cleanup()
        {
            CUnmanagedMessageHandler* lpCleanup = mpUnmanaged;
            if (lpCleanup != null)
            {
                // The inner part is destroyed before the object itself is deleted. Deleting first
                // would leave this call working on freed memory.
                NativeMethods.DestroyHandlerRoot((void*)((nint)lpCleanup + 4));
                NativeMethods.Delete(lpCleanup, 8u);
                mpUnmanaged = null;
            }
            // Keeps this instance reachable until the native teardown above has finished.
            GC.KeepAlive(this);
        }

        public delegate void StatusEventHandler(object sender, StatusEventArgs e);
        /// <summary>
        /// Backing delegate for Status. The add accessor combines handlers into it and the remove
        /// accessor strips them out.
        /// </summary>
        private StatusEventHandler StatusEvent;
        public event StatusEventHandler Status
        {
            // Synchronized locks on this instance, so concurrent add and remove calls cannot
            // overwrite each other's result.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                StatusEvent = (StatusEventHandler)Delegate.Combine(StatusEvent, value);
                GC.KeepAlive(this);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                StatusEvent = (StatusEventHandler)Delegate.Remove(StatusEvent, value);
                GC.KeepAlive(this);
            }
        }

        protected void raise_Status(object value0, StatusEventArgs value1)
        {
            // Reads the field once into a local, so a remove on another thread between the null
            // check and the call cannot leave a null delegate to invoke.
            StatusEventHandler StatusEvent = this.StatusEvent;
            if (StatusEvent != null)
            {
                StatusEvent(value0, value1);
            }
        }

        /// <summary>
        /// The native string is converted through NativeMethods.CStr into a managed string, then
        /// raised with its level boxed into StatusEventArgs.
        /// </summary>
        unsafe public void OnStatus(StatusLevel aLevel, std.basic_string* aMessage)
        {
            if (!mInDesignMode)
            {
                string lText = new string(NativeMethods.CStr(aMessage));
                raise_Status(this, new StatusEventArgs(aLevel, lText));
            }
        }

        public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);
        private ProgressEventHandler ProgressEvent;
        public event ProgressEventHandler Progress
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                ProgressEvent = (ProgressEventHandler)Delegate.Combine(ProgressEvent, value);
                GC.KeepAlive(this);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                ProgressEvent = (ProgressEventHandler)Delegate.Remove(ProgressEvent, value);
                GC.KeepAlive(this);
            }
        }

        protected void raise_Progress(object value0, ProgressEventArgs value1)
        {
            ProgressEventHandler ProgressEvent = this.ProgressEvent;
            if (ProgressEvent != null)
            {
                ProgressEvent(value0, value1);
            }
        }

        /// <summary>
        /// The short is passed on unchanged.
        /// </summary>
        unsafe public void OnProgress(short aProgress)
        {
            if (!mInDesignMode)
            {
                raise_Progress(this, new ProgressEventArgs(aProgress));
            }
        }

        public delegate void DebugEventHandler(object sender, DebugEventArgs e);
        private DebugEventHandler DebugEvent;
        public event DebugEventHandler Debug
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                DebugEvent = (DebugEventHandler)Delegate.Combine(DebugEvent, value);
                GC.KeepAlive(this);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                DebugEvent = (DebugEventHandler)Delegate.Remove(DebugEvent, value);
                GC.KeepAlive(this);
            }
        }

        protected void raise_Debug(object value0, DebugEventArgs value1)
        {
            DebugEventHandler DebugEvent = this.DebugEvent;
            if (DebugEvent != null)
            {
                DebugEvent(value0, value1);
            }
        }

        /// <summary>
        /// Follows the same path as OnStatus, but raises Debug with a DebugLevel.
        /// </summary>
        unsafe public void OnDebug(DebugLevel aLevel, std.basic_string* aMessage)
        {
            if (!mInDesignMode)
            {
                string lText = new string(NativeMethods.CStr(aMessage));
                raise_Debug(this, new DebugEventArgs(aLevel, lText));
            }
        }

        /// <summary>
        /// The debug helpers check mInDesignMode and InDebugMode before any formatting, so
        /// string.Format costs nothing while debug output is off.
        /// </summary>
        public static void DebugEntry()
        {
            if (!mInDesignMode && InDebugMode)
            {
                // Entry passes the flags true,false with text "->". Every exit form passes
                // false,true with "<-".
                EmitDebugMessage(DebugLevel.EntryExit, true, false, "->", null);
            }
        }

        public static void DebugExit(object aRetVal)
        {
            if (!mInDesignMode && InDebugMode)
            {
                // A null return value is routed to the parameterless overload, so DebugExit(null)
                // and DebugExit() emit the same message.
                if (aRetVal == null)
                    DebugExit();
                else
                    EmitDebugMessage(DebugLevel.EntryExit, false, true, "<-", aRetVal);
            }
        }

        public static void DebugExit()
        {
            if (!mInDesignMode && InDebugMode)
            {
                EmitDebugMessage(DebugLevel.EntryExit, false, true, "<-", null);
            }
        }

        /// <summary>
        /// A null format is never handed to string.Format, which would throw ArgumentNullException.
        /// The literal "&lt;- &lt;null&gt;" is emitted instead.
        /// </summary>
        public static void DebugExitFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode && InDebugMode)
            {
                if (aFormat != null)
                {
                    string lText = string.Format(aFormat, aArgs);
                    EmitDebugMessage(DebugLevel.EntryExit, false, true, "<-", lText);
                }
                else
                {
                    EmitDebugMessage(DebugLevel.EntryExit, false, true, "<- <null>", null);
                }
            }
        }

        /// <summary>
        /// Unlike DebugExitFormat, this overload passes a null aFormat to string.Format, which
        /// throws ArgumentNullException, but only while debug output is on.
        /// </summary>
        public static void NotifyDebug(DebugLevel aDebugLevel, string aFormat, params object[] args)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, args);
                EmitDebugMessage(aDebugLevel, false, false, lText, null);
            }
        }

        /// <summary>
        /// aText is passed as it is, without formatting, so braces in it need no escaping.
        /// </summary>
        public static void NotifyDebug(DebugLevel aDebugLevel, string aText)
        {
            if (!mInDesignMode && InDebugMode)
            {
                EmitDebugMessage(aDebugLevel, false, false, aText, null);
            }
        }

        /// <summary>
        /// Joins the message and the exception's ToString with one space. For example, "Open
        /// failed" and an IOException give "Open failed System.IO.IOException: ...". A null
        /// argument throws NullReferenceException once the guard passes.
        /// </summary>
        public static void DebugBasic(object aMessage, Exception aException)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format("{0} {1}", aMessage.ToString(), aException.ToString());
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        /// <summary>
        /// The text comes from aMessage's own ToString, so any object can be logged.
        /// </summary>
        public static void DebugBasic(object aMessage)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = aMessage.ToString();
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        /// <summary>
        /// Calls with one to three arguments bind to the fixed overloads, and only four or more
        /// arguments, or an explicit array, reach the params overload. For example,
        /// DebugBasicFormat("{0}-{1}", 3, 4) gives "3-4".
        /// </summary>
        public static void DebugBasicFormat(string aFormat, object aArg0, object aArg1, object aArg2)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1, aArg2);
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        public static void DebugBasicFormat(string aFormat, object aArg0, object aArg1)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1);
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        /// <summary>
        /// Formats with aProvider instead of the current culture, so numbers and dates follow the
        /// culture the caller passes.
        /// </summary>
        public static void DebugBasicFormat(IFormatProvider aProvider, string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aProvider, aFormat, aArgs);
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        public static void DebugBasicFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArgs);
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        public static void DebugBasicFormat(string aFormat, object aArg0)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArg0);
                EmitDebugMessage(DebugLevel.Basic, false, false, lText, null);
            }
        }

        /// <summary>
        /// The Enhanced forms build text exactly as the DebugBasic forms do, but emit it at
        /// DebugLevel.Enhanced.
        /// </summary>
        public static void DebugEnhanced(object aMessage, Exception aException)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format("{0} {1}", aMessage.ToString(), aException.ToString());
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        public static void DebugEnhanced(object aMessage)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = aMessage.ToString();
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        public static void DebugEnhancedFormat(string aFormat, object aArg0, object aArg1, object aArg2)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1, aArg2);
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        public static void DebugEnhancedFormat(string aFormat, object aArg0, object aArg1)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1);
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        public static void DebugEnhancedFormat(IFormatProvider aProvider, string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aProvider, aFormat, aArgs);
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        public static void DebugEnhancedFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArgs);
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        public static void DebugEnhancedFormat(string aFormat, object aArg0)
        {
            if (!mInDesignMode && InDebugMode)
            {
                string lText = string.Format(aFormat, aArg0);
                EmitDebugMessage(DebugLevel.Enhanced, false, false, lText, null);
            }
        }

        /// <summary>
        /// The status helpers check only mInDesignMode and not InDebugMode, so status text is built
        /// and passed to NotifyStatus whenever design mode is off.
        /// </summary>
        public static void StatusInfo(object aMessage)
        {
            if (!mInDesignMode)
            {
                // A null aMessage throws NullReferenceException here.
                string lText = aMessage.ToString();
                NotifyStatus(StatusLevel.Info, lText);
            }
        }

        public static void StatusInfoFormat(string aFormat, object aArg0, object aArg1, object aArg2)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1, aArg2);
                NotifyStatus(StatusLevel.Info, lText);
            }
        }

        public static void StatusInfoFormat(string aFormat, object aArg0, object aArg1)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1);
                NotifyStatus(StatusLevel.Info, lText);
            }
        }

        /// <summary>
        /// As with the debug helpers, the fixed-argument overloads take calls with one to three
        /// arguments, and this provider overload takes culture-specific formatting.
        /// </summary>
        public static void StatusInfoFormat(IFormatProvider aProvider, string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aProvider, aFormat, aArgs);
                NotifyStatus(StatusLevel.Info, lText);
            }
        }

        public static void StatusInfoFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArgs);
                NotifyStatus(StatusLevel.Info, lText);
            }
        }

        public static void StatusInfoFormat(string aFormat, object aArg0)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0);
                NotifyStatus(StatusLevel.Info, lText);
            }
        }

        /// <summary>
        /// Mirrors StatusInfo and its Format overloads, at StatusLevel.Essential.
        /// </summary>
        public static void StatusEssential(object aMessage)
        {
            if (!mInDesignMode)
            {
                string lText = aMessage.ToString();
                NotifyStatus(StatusLevel.Essential, lText);
            }
        }

        public static void StatusEssentialFormat(string aFormat, object aArg0, object aArg1, object aArg2)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1, aArg2);
                NotifyStatus(StatusLevel.Essential, lText);
            }
        }

        public static void StatusEssentialFormat(string aFormat, object aArg0, object aArg1)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1);
                NotifyStatus(StatusLevel.Essential, lText);
            }
        }

        public static void StatusEssentialFormat(IFormatProvider aProvider, string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aProvider, aFormat, aArgs);
                NotifyStatus(StatusLevel.Essential, lText);
            }
        }

        public static void StatusEssentialFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArgs);
                NotifyStatus(StatusLevel.Essential, lText);
            }
        }

        public static void StatusEssentialFormat(string aFormat, object aArg0)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0);
                NotifyStatus(StatusLevel.Essential, lText);
            }
        }

        /// <summary>
        /// Mirrors StatusInfo and its Format overloads, at StatusLevel.Warning.
        /// </summary>
        public static void StatusWarning(object aMessage)
        {
            if (!mInDesignMode)
            {
                string lText = aMessage.ToString();
                NotifyStatus(StatusLevel.Warning, lText);
            }
        }

        public static void StatusWarningFormat(string aFormat, object aArg0, object aArg1, object aArg2)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1, aArg2);
                NotifyStatus(StatusLevel.Warning, lText);
            }
        }

        public static void StatusWarningFormat(string aFormat, object aArg0, object aArg1)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1);
                NotifyStatus(StatusLevel.Warning, lText);
            }
        }

        public static void StatusWarningFormat(IFormatProvider aProvider, string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aProvider, aFormat, aArgs);
                NotifyStatus(StatusLevel.Warning, lText);
            }
        }

        public static void StatusWarningFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArgs);
                NotifyStatus(StatusLevel.Warning, lText);
            }
        }

        public static void StatusWarningFormat(string aFormat, object aArg0)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0);
                NotifyStatus(StatusLevel.Warning, lText);
            }
        }

        /// <summary>
        /// Mirrors StatusInfo and its Format overloads, at StatusLevel.Error.
        /// </summary>
        public static void StatusError(object aMessage)
        {
            if (!mInDesignMode)
            {
                string lText = aMessage.ToString();
                NotifyStatus(StatusLevel.Error, lText);
            }
        }

        public static void StatusErrorFormat(string aFormat, object aArg0, object aArg1, object aArg2)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1, aArg2);
                NotifyStatus(StatusLevel.Error, lText);
            }
        }

        public static void StatusErrorFormat(string aFormat, object aArg0, object aArg1)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0, aArg1);
                NotifyStatus(StatusLevel.Error, lText);
            }
        }

        public static void StatusErrorFormat(IFormatProvider aProvider, string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aProvider, aFormat, aArgs);
                NotifyStatus(StatusLevel.Error, lText);
            }
        }

        public static void StatusErrorFormat(string aFormat, params object[] aArgs)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArgs);
                NotifyStatus(StatusLevel.Error, lText);
            }
        }

        public static void StatusErrorFormat(string aFormat, object aArg0)
        {
            if (!mInDesignMode)
            {
                string lText = string.Format(aFormat, aArg0);
                NotifyStatus(StatusLevel.Error, lText);
            }
        }

        /// <summary>
        /// Native memory is released only on the disposing path. A call with false does nothing
        /// here.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool aDisposing)
        {
            if (aDisposing)
            {
                Cleanup();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Runs after Cleanup, so finalization is suppressed only once the native object has
            // been freed.
            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }
    }
}

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// Values run from 0 (EntryExit) to 4 (All), in declaration order.
    /// </summary>
    public enum DebugLevel
    {
        EntryExit,
        Parameter,
        Enhanced,
        Basic,
        All
    }
}

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// The library entries are numbered 0 to 43 in order. Application restarts numbering at 100, so
    /// PtTransPlugin, TestCode and Utility take 101 to 103, ReservedAll is 120 and ReservedLocal is
    /// 121.
    /// </summary>
    public enum Group
    {
        PtTransportLib,
        UenergyLib,
        CmdlineLib,
        ConfigToolsCoreFrameworkLib,
        ConfigFwManagedLib,
        CuratorLibraryLib,
        CuratorWrLib,
        E2Lib,
        FlashLib,
        HydTextLib,
        PsHelpLib,
        SqliteMetadataProviderLib,
        TestFlashLib,
        TestEngineLib,
        VlintLibraryLib,
        NvsEngineLib,
        BccmdTransLib,
        ChunksIoImplLib,
        KeyFileLib,
        TrunlockLib,
        HciTransportLib,
        HydParserLib,
        PtapLib,
        CoexValidatorLib,
        DfuImageLib,
        HydProtocolsLib,
        FsifLib,
        HydEepromLib,
        HciPackerLib,
        AclEngineLib,
        AccmdLib,
        DfuEngineLib,
        UeOtauImgLib,
        UciPackerLib,
        UciTransactionLib,
        FastPipeEngineLib,
        SecureKeyEngineLib,
        UenergyDeviceLib,
        HidDfuLib,
        RaldalinDownloadEngineLib,
        HydIspLib,
        IsoEngineLib,
        WlanFtmLib,
        SecurLib,
        Application = 100,
        PtTransPlugin,
        TestCode,
        Utility,
        ReservedAll = 120,
        ReservedLocal
    }
}

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// Info is 0 and All is 4. The Status* helpers pass Info, Essential, Warning and Error, but
    /// never All.
    /// </summary>
    public enum StatusLevel
    {
        Info,
        Essential,
        Warning,
        Error,
        All
    }
}
