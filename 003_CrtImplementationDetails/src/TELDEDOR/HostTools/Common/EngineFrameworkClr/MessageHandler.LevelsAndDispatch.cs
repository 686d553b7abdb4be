using System;
using System.Diagnostics;

namespace TELDEDOR.HostTools.Common.EngineFrameworkClr
{
    /// <summary>
    /// The rest of MessageHandler: registration of each handler and the per-group debug levels.
    /// The static helpers log under the Application group.
    /// </summary>
    public partial class MessageHandler
    {
        // Enabled debug levels per group, one bit per DebugLevel; off until SetDebugLevel, except
        // the groups the native framework's setting names (here TELDEDOR_DEBUG_GROUPS, e.g.
        // "Application,Utility"), which start with every level on.
        private static readonly int[] sDebugLevels = new int[(int)Group.ReservedLocal + 1];

        static MessageHandler()
        {
            foreach (string lName in (Environment.GetEnvironmentVariable("TELDEDOR_DEBUG_GROUPS") ?? "").Split(','))
                if (Enum.TryParse(lName.Trim(), out Group lGroup))
                    SetDebugLevel(DebugLevel.All, true, lGroup);
        }

        public unsafe MessageHandler()
        {
            mpUnmanaged = (CUnmanagedMessageHandler*)NativeMethods.New(8u);
            NativeMethods.CreateHandlerRoot((void*)((nint)mpUnmanaged + 4), this);
        }

        private static int LevelBits(DebugLevel aLevel)
        {
            return aLevel == DebugLevel.All ? (1 << (int)DebugLevel.All) - 1 : 1 << (int)aLevel;
        }

        public static void SetDebugLevel(DebugLevel aLevel, bool aEnable, Group aGroup)
        {
            lock (sDebugLevels)
            {
                if (aEnable) sDebugLevels[(int)aGroup] |= LevelBits(aLevel);
                else sDebugLevels[(int)aGroup] &= ~LevelBits(aLevel);
            }
        }

        public static bool IsDebugLevelEnabled(DebugLevel aLevel)
        {
            return (sDebugLevels[(int)Group.Application] & LevelBits(aLevel)) != 0;
        }

        private static bool InDebugMode
        {
            get { return sDebugLevels[(int)Group.Application] != 0; }
        }

        /// <summary>
        /// Entry and exit lines name the calling method (the first frame outside this class) and
        /// end with " : value" when a value is given.
        /// </summary>
        private static unsafe void EmitDebugMessage(DebugLevel aLevel, bool aEntry, bool aExit, string aText, object aValue)
        {
            if (!IsDebugLevelEnabled(aLevel))
                return;
            string lText = aText;
            if (aEntry || aExit)
            {
                foreach (StackFrame lFrame in new StackTrace().GetFrames())
                {
                    var lMethod = lFrame.GetMethod();
                    if (lMethod != null && lMethod.DeclaringType != typeof(MessageHandler))
                    {
                        lText = string.Format("{0} {1}.{2}", aText, lMethod.DeclaringType?.Name, lMethod.Name);
                        break;
                    }
                }
                if (aValue != null)
                    lText += " : " + aValue;
            }
            std.basic_string lString;
            NativeMethods.InitString(&lString, lText);
            try
            {
                foreach (MessageHandler lHandler in NativeMethods.Handlers())
                    lHandler.OnDebug(aLevel, &lString);
            }
            finally
            {
                NativeMethods.FreeString(&lString);
            }
        }

        private static unsafe void NotifyStatus(StatusLevel aLevel, string aText)
        {
            std.basic_string lString;
            NativeMethods.InitString(&lString, aText);
            try
            {
                foreach (MessageHandler lHandler in NativeMethods.Handlers())
                    lHandler.OnStatus(aLevel, &lString);
            }
            finally
            {
                NativeMethods.FreeString(&lString);
            }
        }
    }
}
