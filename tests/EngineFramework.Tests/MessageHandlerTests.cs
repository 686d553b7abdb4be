/*
 * Checks that static MessageHandler calls reach the events of a handler instance: status and
 * progress messages, and debug lines only when SetDebugLevel has turned on the matching level.
 * Listen builds a handler whose three events all append to one list, and each test disposes it so
 * later messages stop reaching the list.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using Xunit;

public class MessageHandlerTests
{
    private readonly List<string> mEvents = new List<string>();

    private MessageHandler Listen()
    {
        var handler = new MessageHandler();
        handler.Status += (s, e) => mEvents.Add(e.Level + " " + e.Message);
        handler.Progress += (s, e) => mEvents.Add("Progress " + e.Value);
        handler.Debug += (s, e) => mEvents.Add(e.Level + " " + e.Message);
        return handler;
    }

    /// <summary>
    /// NoInlining keeps Compute in its own stack frame, because the entry and exit lines name the
    /// calling method.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static int Compute()
    {
        MessageHandler.DebugEntry();
        MessageHandler.DebugBasicFormat("working on {0}", 7);
        // DebugExit is given the return value, which the exit line prints after the colon.
        MessageHandler.DebugExit(42);
        return 42;
    }

    [Fact]
    public void StatusAndProgressReachTheHandler()
    {
        using (var handler = Listen())
        {
            MessageHandler.StatusError("short");
            // The format argument is filled in before the event fires.
            MessageHandler.StatusWarningFormat("a longer message than {0} bytes", 15);
            handler.OnProgress(42);
        }
        Assert.Equal(new[] { "Error short", "Warning a longer message than 15 bytes", "Progress 42" }, mEvents);
    }

    [Fact]
    public void DebugOutputFollowsSetDebugLevel()
    {
        using (Listen())
        {
            Compute();
            // No debug level is on yet, so nothing arrives.
            Assert.Empty(mEvents);
            Assert.False(MessageHandler.IsDebugLevelEnabled(DebugLevel.Basic));

            MessageHandler.SetDebugLevel(DebugLevel.Basic, true, Group.Application);
            Assert.True(MessageHandler.IsDebugLevelEnabled(DebugLevel.Basic));
            Assert.False(MessageHandler.IsDebugLevelEnabled(DebugLevel.EntryExit));
            Compute();
            Assert.Equal(new[] { "Basic working on 7" }, mEvents);

            mEvents.Clear();
            // All adds entry and exit lines around the basic one.
            MessageHandler.SetDebugLevel(DebugLevel.All, true, Group.Application);
            Compute();
            Assert.Equal(new[] { "EntryExit -> MessageHandlerTests.Compute", "Basic working on 7",
                "EntryExit <- MessageHandlerTests.Compute : 42" }, mEvents);

            mEvents.Clear();
            // false turns every level off again, restoring the quiet state that other tests start
            // from.
            MessageHandler.SetDebugLevel(DebugLevel.All, false, Group.Application);
            Compute();
            Assert.Empty(mEvents);
        }
    }

    [Fact]
    public void DisposedHandlerGetsNothingAndDisposesTwice()
    {
        var handler = Listen();
        handler.Dispose();
        // A second Dispose must not throw, and a disposed handler no longer receives static status
        // messages.
        handler.Dispose();
        MessageHandler.StatusInfo("after dispose");
        Assert.Empty(mEvents);
    }
}
