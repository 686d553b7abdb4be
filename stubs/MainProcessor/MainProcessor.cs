// Stand-in for the radio flashing processor (MainProcessor.dll): flashes the NXP images into the
// accessory stand-in waiting in NXP DFU mode (FlashTools.UsbBus) and restarts it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FlashTools;

namespace MotorolaSolutions.SubscriberTools.MainProcessor
{
    using MotorolaSolutions.SubscriberTools.FZapIICommonLibrary;

    public class FZapProcessor
    {
        readonly string port;

        public FZapProcessor(Platform platform, string portName, object logger, object progress) { port = portName; }

        /// <summary>0 when every image was written; 1 when no device waits in NXP DFU mode.</summary>
        public int FlashRadio(object callback, Queue<string> binPaths)
        {
            UsbDevice dev = UsbBus.Find(UsbBus.NxpDfuId);
            if (dev == null)
                return 1;
            foreach (string bin in binPaths)
                if (!File.Exists(bin))
                    throw new FZapExceptionClass(2, "Image not found: " + bin);
            File.WriteAllBytes(dev.DataFile("nxp.bin"), binPaths.SelectMany(File.ReadAllBytes).ToArray());
            return 0;
        }

        public void ResetRadio(object callback)
        {
            UsbDevice dev = UsbBus.Find(UsbBus.NxpDfuId);
            if (dev != null)
                dev.SetMode("CDC");
        }
    }
}
