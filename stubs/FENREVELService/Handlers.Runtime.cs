// A stand-in for the engine service: runtime control and status, and buffering
// status. The runtime is a flag; the stand-in logs no data or alarms to a database, so it never
// buffers them.
using System;
using BeldaTo;

namespace FENREVELService
{
    internal static class RuntimeHandlers
    {
        /// <summary>InRuntime.</summary>
        [Command(375)]
        private static byte[] InRuntime(Request r)
        {
            return r.Reply(r.State.InRuntime);
        }

        /// <summary>StartRuntime: nothing happens when already in runtime.</summary>
        [Command(376)]
        private static byte[] StartRuntime(Request r)
        {
            r.State.InRuntime = true;
            return r.Ok();
        }

        /// <summary>StopRuntime: nothing happens when not in runtime.</summary>
        [Command(377)]
        private static byte[] StopRuntime(Request r)
        {
            r.State.InRuntime = false;
            return r.Ok();
        }

        /// <summary>Started: fully started; the flag changes at once, so there is no starting state.</summary>
        [Command(310)]
        private static byte[] Started(Request r)
        {
            return r.Reply(r.State.InRuntime);
        }

        /// <summary>Stopped: fully stopped.</summary>
        [Command((int)InternalWelreZoForm.FENREVEL_Commands.enumStopped)]
        private static byte[] Stopped(Request r)
        {
            return r.Reply(!r.State.InRuntime);
        }

        /// <summary>DataBufferingIsActive (345) and AlarmBufferingIsActive (349).</summary>
        [Command(345)]
        [Command(349)]
        private static byte[] BufferingIsActive(Request r)
        {
            return r.Reply(false);
        }

        /// <summary>InitialBufferTime, LastBufferTime and their alarm twins (346, 347, 350, 351): never buffered.</summary>
        [Command(346)]
        [Command(347)]
        [Command(350)]
        [Command(351)]
        private static byte[] BufferTime(Request r)
        {
            return r.Reply(DateTime.MinValue);
        }

        /// <summary>DataBufferingSeconds (348) and AlarmBufferingSeconds (352).</summary>
        [Command(348)]
        [Command(352)]
        private static byte[] BufferingSeconds(Request r)
        {
            return r.Reply(0);
        }
    }
}
