// Plain stand-in for the IR learning module, a device that can't be had here: an IR-712A behind
// every COM port and one IR-712-MTCP at 127.0.0.1, held in memory. It opens no serial port and no
// socket; IR_API_Class reaches it where the real module would answer. It keeps its settings, a
// flash summary and flash IR data, and in learn mode it captures a generated signal that stands
// for the remote's key press. What it emits is written to System.Diagnostics.Trace.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using static IRAPI_Ns.IR_API_Class;

namespace IRAPI_Ns
{
    internal sealed class IrModuleStandIn
    {
        /// <summary>Time from learn mode on until the stand-in "presses the remote's key".</summary>
        const int KeyPressDelayMs = 800;
        const uint FirmwareVersion = 0x00010000;       // 1.0.0
        const ulong MacAddress = 0x02_00_00_00_07_12;  // a locally administered address

        static readonly BasicSetParams RtuDefaults = new BasicSetParams
        {
            ucBaudrateIndex = (byte)FRAME.BAUDRATE_INDEX.BRATE_115200, ucData = 8, ucParity = (byte)FRAME.PARITY_DEF.PARITY_NONE,
            ucStop = (byte)FRAME.STOPBITS_INDEX.STOPBITS_1, ucNetID = 1, usMBRespDlyT = 3, usGapTime = 80,
        };
        static readonly BasicSetParamsMTCP EthDefaults = new BasicSetParamsMTCP
        {
            ucAddrType = 0, ulIPAddr = 0x7F000001, ulMaskAddr = 0xFF000000, ulGWAddr = 0, ucNetID = 1, ulIdleTOut = 0, usGapTime = 72,
        };
        static readonly Stopwatch Clock = Stopwatch.StartNew();
        static readonly Random Keys = new Random();

        public readonly ushort Name;           // 17: IR-712A, 33: IR-712-MTCP
        readonly byte channelMask;             // the output channels it has, one bit each
        public BasicSetParams Rtu;             // RTU settings in force
        public BasicSetParamsMTCP Eth;         // Ethernet settings in force
        BasicSetParamsMTCP? pendingEth;        // set with "no reboot", taken at the next reboot
        public int Boots;                      // each reboot drops the open TCP connections
        public readonly ushort[] FlashSummary = new ushort[SummaryWords];
        public readonly byte[][] FlashData = new byte[MaxCmd + 1][];
        bool learning;
        long keyPressAtMs;
        byte[] captured;

        IrModuleStandIn(ushort name, byte channels)
        {
            Name = name;
            channelMask = channels;
        }

        public static IrModuleStandIn NewRtu() => new IrModuleStandIn(17, 0x3F) { Rtu = RtuDefaults };

        public static IrModuleStandIn NewEth() => new IrModuleStandIn((ushort)IRSearchModuleIndex.IR_712_MTCP, 0x03) { Eth = EthDefaults };

        /// <summary>It answers a frame sent with its own serial settings and its net ID (netID -1: none given).</summary>
        public bool AnswersRtu(byte baud, byte data, byte parity, byte stop, int netID) =>
            baud == Rtu.ucBaudrateIndex && data == Rtu.ucData && parity == Rtu.ucParity && stop == Rtu.ucStop && (netID < 0 || netID == Rtu.ucNetID);

        public bool AnswersEth(uint ip, byte netID) => ip == Eth.ulIPAddr && netID == Eth.ucNetID;

        /// <summary>Back on the default serial settings until the next set.</summary>
        public void ResetRtu() => Rtu = RtuDefaults;

        public void SetEth(BasicSetParamsMTCP set, bool reboot)
        {
            pendingEth = set;
            if (reboot) Reboot();
        }

        public void Reboot()
        {
            Eth = pendingEth ?? Eth;
            pendingEth = null;
            Boots++;
        }

        public SearchRespEth SearchReply() => new SearchRespEth
        {
            ucModIndex = (byte)Name, ucAddrType = Eth.ucAddrType, ulIPAddr = Eth.ulIPAddr, ulMaskAddr = Eth.ulMaskAddr, ulGWAddr = Eth.ulGWAddr,
            ucNetID = Eth.ucNetID, ulIdleTOut = Eth.ulIdleTOut, ulFwVer = FirmwareVersion, ucHwMode = 0, dwlMacAddr = MacAddress,
        };

        public void SetLearnMode(bool on)
        {
            CapturedSignal();
            learning = on;
            if (!on) return;
            captured = null;
            keyPressAtMs = Clock.ElapsedMilliseconds + KeyPressDelayMs;
        }

        /// <summary>The signal captured in learn mode, or null while none is.</summary>
        public byte[] CapturedSignal()
        {
            if (learning && captured == null && Clock.ElapsedMilliseconds >= keyPressAtMs) captured = GenerateSignal();
            return captured;
        }

        /// <summary>True once a signal is captured; waits up to timeoutMs for it.</summary>
        public bool WaitForSignal(int timeoutMs)
        {
            long deadline = Clock.ElapsedMilliseconds + Math.Max(0, timeoutMs);
            while (CapturedSignal() == null && Clock.ElapsedMilliseconds < deadline) Thread.Sleep(10);
            return captured != null;
        }

        public int Emit(ushort cmdNo, byte channels, byte[] data)
        {
            if (channels == 0 || (channels & ~channelMask) != 0) return ERR_INVALID_PARAM;
            Trace.WriteLine(string.Format("IR module stand-in {0}: emits command {1} on channels 0x{2:X2}, {3} bytes", Name, cmdNo, channels, data.Length));
            return OK;
        }

        /// <summary>A NEC-style frame of a random key: leader, 32 bits (address, ~address, command,
        /// ~command, LSB first) and a stop mark, as mark/space durations in microseconds (16-bit LE).</summary>
        static byte[] GenerateSignal()
        {
            int address = Keys.Next(256), command = Keys.Next(256);
            uint code = (uint)(address | (~address & 0xFF) << 8 | command << 16 | (~command & 0xFF) << 24);
            var pulses = new List<ushort> { 9000, 4500 };
            for (int bit = 0; bit < 32; bit++)
            {
                pulses.Add(560);
                pulses.Add((ushort)((code >> bit & 1) != 0 ? 1690 : 560));
            }
            pulses.Add(560);
            return pulses.SelectMany(p => BitConverter.GetBytes(p)).ToArray();
        }
    }
}
