// Replacement of the IR_API_Class library (outside code that can't be had here), written from
// what the demo windows call. It does the library's own work for real: the library buffer, its
// file, this machine's NICs, COM port and socket bookkeeping, the receive timeouts. The module
// it talks to is the in-memory stand-in in IrModuleStandIn.cs: no serial port and no socket is
// opened.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace IRAPI_Ns
{
    public static class IR_API_Class
    {
        public static class FRAME
        {
            public enum BAUDRATE_INDEX { BRATE_9600 = 6, BRATE_19200 = 7, BRATE_38400 = 8, BRATE_57600 = 9, BRATE_115200 = 10 }
            public enum PARITY_DEF { PARITY_NONE = 0, PARITY_ODD = 1, PARITY_EVEN = 2 }
            public enum STOPBITS_INDEX { STOPBITS_1 = 1, STOPBITS_2 = 2 }
        }

        public enum IRSearchModuleIndex { IR_712_MTCP = 33 }

        public struct BasicSetParams
        {
            public byte ucBaudrateIndex, ucData, ucParity, ucStop, ucNetID;
            public ushort usMBRespDlyT, usGapTime;
        }

        public struct BasicSetParamsMTCP
        {
            public byte ucAddrType;
            public uint ulIPAddr, ulMaskAddr, ulGWAddr;
            public byte ucNetID;
            public uint ulIdleTOut;
            public ushort usGapTime;
        }

        public struct SearchRespEth
        {
            public byte ucModIndex, ucAddrType;
            public uint ulIPAddr, ulMaskAddr, ulGWAddr;
            public byte ucNetID;
            public uint ulIdleTOut, ulFwVer;
            public byte ucHwMode;
            public ulong dwlMacAddr;
        }

        // Return codes. The windows name 0, 1 (COM port status), 2, 38, 39 and 45.
        internal const int OK = 0;
        internal const int COM_PORT_AVAILABLE = 1;
        internal const int RESET_TO_DEFAULT_TEMPORARILY = 2;
        internal const int ERR_INVALID_PARAM = 3;
        internal const int ERR_NO_SUCH_PORT = 4;
        internal const int ERR_PORT_IN_USE = 5;
        internal const int ERR_BUFFER_TOO_SMALL = 6;
        internal const int ERR_NO_LEARNED_SIGNAL = 7;
        internal const int ERR_NO_IR_DATA = 8;
        internal const int ERR_CMD_PAST_FLASH_TOTAL = 9;
        internal const int ERR_FILE_IO = 10;
        internal const int ERR_FILE_FORMAT = 11;
        internal const int ERR_NO_SUCH_NIC = 12;
        internal const int ERR_INVALID_SOCKET = 13;
        internal const int ERR_NOT_CONNECTED = 14;
        internal const int ERR_COM = 38;
        internal const int ERR_RESET_FAILED = 39;
        internal const int ERR_TIMEOUT = 45;
        /// <summary>Returned by the socket constructors instead of a handle (handles are 1 and up).</summary>
        internal const int NO_SOCKET = -1;

        internal const int MaxCmd = 512, SummaryWords = 13, MaxDevices = 11;
        const int MaxNameLen = 100, MaxComPort = 32;
        const uint ApiVersion = 0x01000000;                  // 1.0.0.0
        const uint ApiDate = 2026u << 16 | 12u << 8 | 16u;   // 2026-12-16
        static readonly byte[] FileMagic = Encoding.ASCII.GetBytes("IRAPILB1");

        /// <summary>One lock around every call: the UI thread and the download/load threads call in.</summary>
        static readonly object Sync = new object();

        // The library buffer: the 13-word summary and, per command number 1..512, the names and
        // the learned IR data (index 0 unused; null = not set).
        static ushort[] summary = new ushort[SummaryWords];
        static byte[][] devNames = new byte[MaxCmd + 1][], cmdNames = new byte[MaxCmd + 1][], irData = new byte[MaxCmd + 1][];

        static ushort rtuTimeout = 1000, mtcpTimeout = 1000, mudpTimeout = 1000;

        sealed class ComPort { public bool Open; public byte Baud, Data, Parity, Stop; public readonly IrModuleStandIn Module = IrModuleStandIn.NewRtu(); }
        static readonly ComPort[] ports = Enumerable.Range(0, MaxComPort + 1).Select(_ => new ComPort()).ToArray();

        /// <summary>A TCP socket is connected while ConnectedBoot equals the module's boot count.</summary>
        sealed class IrSocket { public bool Udp; public uint ServerIP; public byte NetID; public int ConnectedBoot = -1; }
        static readonly Dictionary<int, IrSocket> sockets = new Dictionary<int, IrSocket>();
        static int nextSocket = 1;
        static readonly IrModuleStandIn ethModule = IrModuleStandIn.NewEth();
        static List<SearchRespEth> found = new List<SearchRespEth>();
        static List<KeyValuePair<uint, string>> nics;

        // ---- Library

        public static uint IR_GetAPIVersion() => ApiVersion;

        public static uint IR_GetAPIDate() => ApiDate;

        // ---- Library buffer (the module index is accepted for every module type)

        public static int IR_SetIRCmdSummaryBuffer(ushort moduleIndex, ushort[] data, ushort len)
        {
            lock (Sync)
            {
                if (data == null || len < 2 || len > SummaryWords || len > data.Length || !IsSummaryCounts(data))
                    return ERR_INVALID_PARAM;
                summary = new ushort[SummaryWords];
                Array.Copy(data, summary, len);
                return OK;
            }
        }

        public static int IR_GetIRCmdSummaryBuffer(ushort moduleIndex, ushort[] data, ushort len)
        {
            lock (Sync)
            {
                if (data == null || len > data.Length) return ERR_INVALID_PARAM;
                Array.Copy(summary, data, Math.Min((int)len, SummaryWords));
                return OK;
            }
        }

        public static int IR_SetIrDevCmdNameInBuffer(ushort cmdNo, byte[] dev, ushort devLen, byte[] cmd, ushort cmdLen)
        {
            lock (Sync)
            {
                if (!IsCmdNo(cmdNo) || dev == null || cmd == null || devLen > dev.Length || cmdLen > cmd.Length || devLen > MaxNameLen || cmdLen > MaxNameLen)
                    return ERR_INVALID_PARAM;
                devNames[cmdNo] = dev.Take(devLen).ToArray();
                cmdNames[cmdNo] = cmd.Take(cmdLen).ToArray();
                return OK;
            }
        }

        public static int IR_GetIrDevCmdNameInBuffer(ushort cmdNo, byte[] dev, ushort devBufLen, ref ushort devLen, byte[] cmd, ushort cmdBufLen, ref ushort cmdLen)
        {
            lock (Sync)
            {
                if (!IsCmdNo(cmdNo) || dev == null || cmd == null || devBufLen > dev.Length || cmdBufLen > cmd.Length) return ERR_INVALID_PARAM;
                byte[] d = devNames[cmdNo] ?? Array.Empty<byte>(), c = cmdNames[cmdNo] ?? Array.Empty<byte>();
                if (d.Length > devBufLen || c.Length > cmdBufLen) return ERR_BUFFER_TOO_SMALL;
                d.CopyTo(dev, 0);
                c.CopyTo(cmd, 0);
                devLen = (ushort)d.Length;
                cmdLen = (ushort)c.Length;
                return OK;
            }
        }

        public static int IR_ChkIrDataExistInBuffer(ushort cmdNo)
        {
            lock (Sync) return IsCmdNo(cmdNo) && irData[cmdNo] != null ? 1 : 0;
        }

        public static int IR_ClearOneIRLrnDataInAPI(ushort cmdNo, ushort moduleIndex)
        {
            lock (Sync)
            {
                if (!IsCmdNo(cmdNo)) return ERR_INVALID_PARAM;
                irData[cmdNo] = null;
                return OK;
            }
        }

        /// <summary>Writes the whole buffer: magic, summary, then per command its three byte blocks.</summary>
        public static int IR_SaveIRCmdsToFile(string path)
        {
            lock (Sync)
            {
                try
                {
                    using (var w = new BinaryWriter(File.Create(path)))
                    {
                        w.Write(FileMagic);
                        foreach (ushort word in summary) w.Write(word);
                        for (int n = 1; n <= MaxCmd; n++)
                            foreach (byte[] block in new[] { devNames[n], cmdNames[n], irData[n] })
                            {
                                w.Write((ushort)(block?.Length ?? 0));
                                if (block != null) w.Write(block);
                            }
                    }
                    return OK;
                }
                catch (Exception e) when (IsFileError(e)) { return ERR_FILE_IO; }
            }
        }

        /// <summary>Reads a file written by IR_SaveIRCmdsToFile; the buffer changes only if all of it reads well.</summary>
        public static int IR_LoadIRCmdsFromFile(string path)
        {
            lock (Sync)
            {
                try
                {
                    using (var r = new BinaryReader(File.OpenRead(path)))
                    {
                        if (!r.ReadBytes(FileMagic.Length).SequenceEqual(FileMagic)) return ERR_FILE_FORMAT;
                        ushort[] words = Enumerable.Range(0, SummaryWords).Select(_ => r.ReadUInt16()).ToArray();
                        var blocks = new byte[3][][] { new byte[MaxCmd + 1][], new byte[MaxCmd + 1][], new byte[MaxCmd + 1][] };
                        for (int n = 1; n <= MaxCmd; n++)
                            for (int b = 0; b < 3; b++)
                            {
                                int len = r.ReadUInt16();
                                if (b < 2 && len > MaxNameLen) return ERR_FILE_FORMAT;
                                if (len > 0) blocks[b][n] = r.ReadBytes(len);
                                if (len > 0 && blocks[b][n].Length != len) return ERR_FILE_FORMAT;
                            }
                        if (r.BaseStream.Position != r.BaseStream.Length || !IsSummaryCounts(words)) return ERR_FILE_FORMAT;
                        summary = words;
                        devNames = blocks[0];
                        cmdNames = blocks[1];
                        irData = blocks[2];
                    }
                    return OK;
                }
                catch (EndOfStreamException) { return ERR_FILE_FORMAT; }
                catch (Exception e) when (IsFileError(e)) { return ERR_FILE_IO; }
            }
        }

        // ---- NICs and module search

        public static int IR_ChkNIC(ref int count)
        {
            lock (Sync)
            {
                nics = ReadNics();
                count = nics.Count;
                return OK;
            }
        }

        public static int IR_GetNICInfo(byte index, byte[] desc, int descBufLen, ref int descLen, ref uint ip)
        {
            lock (Sync)
            {
                if (nics == null) nics = ReadNics();
                if (index >= nics.Count) return ERR_NO_SUCH_NIC;
                if (desc == null || descBufLen < 0 || descBufLen > desc.Length) return ERR_INVALID_PARAM;
                byte[] text = Encoding.ASCII.GetBytes(nics[index].Value);
                descLen = Math.Min(text.Length, descBufLen);
                Array.Copy(text, desc, descLen);
                if (descLen < descBufLen) desc[descLen] = 0;
                ip = nics[index].Key;
                return OK;
            }
        }

        /// <summary>Listens timeoutMs for replies; the stand-in module answers a search from one of
        /// this machine's NICs, and a search from any other address finds no module.</summary>
        public static int IR_EthSearchModules(uint nicIP, ref byte count, uint timeoutMs)
        {
            lock (Sync)
            {
                if (!IsLocalAddress(nicIP))
                {
                    found = new List<SearchRespEth>();
                    count = 0;
                    return ERR_NO_SUCH_NIC;
                }
                Thread.Sleep((int)Math.Min(timeoutMs, int.MaxValue));
                found = new List<SearchRespEth> { ethModule.SearchReply() };
                count = (byte)found.Count;
                return OK;
            }
        }

        public static int IR_EthGetSearchModuleInfo(ushort index, ref SearchRespEth resp)
        {
            lock (Sync)
            {
                if (index >= found.Count) return ERR_INVALID_PARAM;
                resp = found[index];
                return OK;
            }
        }

        // ---- Modbus RTU

        public static int IR_GetComPortStatus(byte port)
        {
            // In this stub the status comes only from its own open flags for ports 1 to 32, so a
            // port the machine lacks, or one another program holds, still reports available,
            // whereas a real serial library asks the operating system and reports such a port as
            // missing or in use.
            lock (Sync) return !IsComPort(port) ? ERR_NO_SUCH_PORT : ports[port].Open ? ERR_PORT_IN_USE : COM_PORT_AVAILABLE;
        }

        public static int IR_OpenCom(byte port, byte baudIndex, byte dataBits, byte parity, byte stopBits)
        {
            lock (Sync)
            {
                if (!IsComPort(port)) return ERR_NO_SUCH_PORT;
                if (ports[port].Open) return ERR_PORT_IN_USE;
                if (!IsFrame(baudIndex, dataBits, parity, stopBits)) return ERR_INVALID_PARAM;
                ComPort p = ports[port];
                p.Baud = baudIndex;
                p.Data = dataBits;
                p.Parity = parity;
                p.Stop = stopBits;
                // Only the frame settings are recorded and no operating-system port is opened, so
                // any port number from 1 to 32 opens here even on a machine without that port,
                // which a real serial open would refuse.
                p.Open = true;
                return OK;
            }
        }

        public static int IR_CloseCom(byte port)
        {
            lock (Sync)
            {
                if (!IsComPort(port)) return ERR_NO_SUCH_PORT;
                if (!ports[port].Open) return ERR_COM;
                ports[port].Open = false;
                return OK;
            }
        }

        public static int IR_ChkModuleName(byte port, byte id, ref ushort name)
        {
            lock (Sync) return ModuleName(ReachRtu(port, id, out IrModuleStandIn m), m, ref name);
        }

        public static int IR_GetBasicSetting(byte port, byte id, ref BasicSetParams set)
        {
            lock (Sync)
            {
                int rc = ReachRtu(port, id, out IrModuleStandIn m);
                if (rc == OK) set = m.Rtu;
                return rc;
            }
        }

        /// <summary>The module takes the new settings at once, so the port must be reopened with them.</summary>
        public static int IR_SetBasicSetting(byte port, byte id, BasicSetParams set)
        {
            lock (Sync)
            {
                int rc = ReachRtu(port, id, out IrModuleStandIn m);
                if (rc != OK) return rc;
                if (!IsFrame(set.ucBaudrateIndex, set.ucData, set.ucParity, set.ucStop) || !IsNetID(set.ucNetID)) return ERR_INVALID_PARAM;
                m.Rtu = set;
                return OK;
            }
        }

        /// <summary>2: the module runs on the default settings until the next set; 38: the port is not open;
        /// 39: the module did not answer.</summary>
        public static int IR_ResetIRModule(byte port)
        {
            lock (Sync)
            {
                int rc = ReachRtu(port, -1, out IrModuleStandIn m);
                if (rc == ERR_TIMEOUT) return ERR_RESET_FAILED;
                if (rc != OK) return ERR_COM;
                m.ResetRtu();
                return RESET_TO_DEFAULT_TEMPORARILY;
            }
        }

        public static int IR_LrnModeSet(byte port, byte id, byte mode)
        {
            lock (Sync) return LearnMode(ReachRtu(port, id, out IrModuleStandIn m), m, mode);
        }

        public static int IR_IsIRLearnOK(byte port, ref ushort ok, ushort timeoutMs)
        {
            lock (Sync) return IsLearnOK(ReachRtu(port, -1, out IrModuleStandIn m), m, ref ok, timeoutMs);
        }

        public static int IR_GetIRCmdAfterLearn(byte port, byte id, ushort cmdNo)
        {
            lock (Sync) return StoreLearned(ReachRtu(port, id, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_RunCommand(byte port, byte id, ushort cmdNo, byte ch)
        {
            lock (Sync) return RunCommand(ReachRtu(port, id, out IrModuleStandIn m), m, cmdNo, ch);
        }

        public static int IR_EmitIrSignal(byte port, byte id, ushort cmdNo, byte ch)
        {
            lock (Sync) return EmitFromFlash(ReachRtu(port, id, out IrModuleStandIn m), m, cmdNo, ch);
        }

        public static int IR_SetIRCmdSummary(byte port, byte id, ushort moduleIndex)
        {
            lock (Sync) return WriteSummary(ReachRtu(port, id, out IrModuleStandIn m), m);
        }

        public static int IR_GetIRCmdSummary(byte port, byte id, ushort moduleIndex, ushort[] data, ushort len)
        {
            lock (Sync) return ReadSummary(ReachRtu(port, id, out IrModuleStandIn m), m, data, len);
        }

        public static int IR_DLOneIRDataToModule(byte port, byte id, ushort cmdNo)
        {
            lock (Sync) return Download(ReachRtu(port, id, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_LDOneIRDataToAPI(byte port, byte id, ushort cmdNo)
        {
            lock (Sync) return Load(ReachRtu(port, id, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_GetModbusRecvTimeout()
        {
            lock (Sync) return rtuTimeout;
        }

        public static int IR_SetModbusRecvTimeout(ushort timeoutMs)
        {
            lock (Sync) rtuTimeout = timeoutMs;
            return OK;
        }

        // ---- Modbus TCP

        public static int IR_MTCP_TCPNew()
        {
            // The handle comes from this stub's own counter, starting at 1, rather than from an
            // operating-system socket, and nothing is created on the network.
            lock (Sync) return NewSocket(new IrSocket());
        }

        public static int IR_MTCP_TCPNew1(uint nicIP)
        {
            lock (Sync) return IsLocalAddress(nicIP) ? NewSocket(new IrSocket()) : NO_SOCKET;
        }

        /// <summary>45 when no module at serverIP with netID answers within timeoutMs.</summary>
        public static int IR_MTCP_Connect(int sock, uint serverIP, byte netID, ushort timeoutMs)
        {
            lock (Sync)
            {
                if (!sockets.TryGetValue(sock, out IrSocket s) || s.Udp) return ERR_INVALID_SOCKET;
                // No TCP connection is attempted: success depends only on serverIP and netID
                // matching the simulated module's current settings, and every miss waits the whole
                // timeout, whereas a real TCP connect to an address with nothing listening can
                // fail at once with a refused connection.
                if (!ethModule.AnswersEth(serverIP, netID))
                {
                    Thread.Sleep(timeoutMs);
                    return ERR_TIMEOUT;
                }
                s.ConnectedBoot = ethModule.Boots;
                return OK;
            }
        }

        public static int IR_MTCP_TCPClose(int sock)
        {
            lock (Sync) return CloseSocket(sock, false);
        }

        public static int IR_MTCP_ChkModuleName(int sock, ref ushort name)
        {
            lock (Sync) return ModuleName(ReachEth(sock, false, out IrModuleStandIn m), m, ref name);
        }

        public static int IR_MTCP_GetBasicSetting(int sock, ref BasicSetParamsMTCP set)
        {
            lock (Sync) return GetEthSetting(ReachEth(sock, false, out IrModuleStandIn m), m, ref set);
        }

        public static int IR_MTCP_SetBasicSetting(int sock, BasicSetParamsMTCP set, byte writeAction)
        {
            lock (Sync) return SetEthSetting(ReachEth(sock, false, out IrModuleStandIn m), m, set, writeAction);
        }

        public static int IR_MTCP_RebootIRModule(int sock)
        {
            lock (Sync) return Reboot(ReachEth(sock, false, out IrModuleStandIn m), m);
        }

        public static int IR_MTCP_LrnModeSet(int sock, byte mode)
        {
            lock (Sync) return LearnMode(ReachEth(sock, false, out IrModuleStandIn m), m, mode);
        }

        public static int IR_MTCP_IsIRLearnOK(int sock, ref ushort ok, int timeoutMs)
        {
            lock (Sync) return IsLearnOK(ReachEth(sock, false, out IrModuleStandIn m), m, ref ok, timeoutMs);
        }

        public static int IR_MTCP_GetIRCmdAfterLearn(int sock, ushort cmdNo)
        {
            lock (Sync) return StoreLearned(ReachEth(sock, false, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_MTCP_RunCommand(int sock, ushort cmdNo, byte ch)
        {
            lock (Sync) return RunCommand(ReachEth(sock, false, out IrModuleStandIn m), m, cmdNo, ch);
        }

        public static int IR_MTCP_EmitIrSignal(int sock, ushort cmdNo, byte ch)
        {
            lock (Sync) return EmitFromFlash(ReachEth(sock, false, out IrModuleStandIn m), m, cmdNo, ch);
        }

        public static int IR_MTCP_SetIRCmdSummary(int sock, ushort moduleIndex)
        {
            lock (Sync) return WriteSummary(ReachEth(sock, false, out IrModuleStandIn m), m);
        }

        public static int IR_MTCP_GetIRCmdSummary(int sock, ushort moduleIndex, ushort[] data, ushort len)
        {
            lock (Sync) return ReadSummary(ReachEth(sock, false, out IrModuleStandIn m), m, data, len);
        }

        public static int IR_MTCP_DLOneIRDataToModule(int sock, ushort cmdNo)
        {
            lock (Sync) return Download(ReachEth(sock, false, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_MTCP_LDOneIRDataToAPI(int sock, ushort cmdNo)
        {
            lock (Sync) return Load(ReachEth(sock, false, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_MTCP_GetModbusRecvTimeout()
        {
            lock (Sync) return mtcpTimeout;
        }

        public static int IR_MTCP_SetModbusRecvTimeout(ushort timeoutMs)
        {
            lock (Sync) mtcpTimeout = timeoutMs;
            return OK;
        }

        // ---- Modbus UDP

        public static int IR_MUDP_UDPNew(uint serverIP, byte netID)
        {
            lock (Sync) return NewSocket(new IrSocket { Udp = true, ServerIP = serverIP, NetID = netID });
        }

        public static int IR_MUDP_UDPNew1(uint nicIP, uint serverIP, byte netID)
        {
            lock (Sync) return IsLocalAddress(nicIP) ? NewSocket(new IrSocket { Udp = true, ServerIP = serverIP, NetID = netID }) : NO_SOCKET;
        }

        public static int IR_MUDP_UDPClose(int sock)
        {
            lock (Sync) return CloseSocket(sock, true);
        }

        public static int IR_MUDP_ChkModuleName(int sock, ref ushort name)
        {
            lock (Sync) return ModuleName(ReachEth(sock, true, out IrModuleStandIn m), m, ref name);
        }

        public static int IR_MUDP_GetBasicSetting(int sock, ref BasicSetParamsMTCP set)
        {
            lock (Sync) return GetEthSetting(ReachEth(sock, true, out IrModuleStandIn m), m, ref set);
        }

        public static int IR_MUDP_SetBasicSetting(int sock, BasicSetParamsMTCP set, byte writeAction)
        {
            lock (Sync) return SetEthSetting(ReachEth(sock, true, out IrModuleStandIn m), m, set, writeAction);
        }

        public static int IR_MUDP_RebootIRModule(int sock)
        {
            lock (Sync) return Reboot(ReachEth(sock, true, out IrModuleStandIn m), m);
        }

        public static int IR_MUDP_LrnModeSet(int sock, byte mode)
        {
            lock (Sync) return LearnMode(ReachEth(sock, true, out IrModuleStandIn m), m, mode);
        }

        public static int IR_MUDP_IsIRLearnOK(int sock, ref ushort ok, int timeoutMs)
        {
            lock (Sync) return IsLearnOK(ReachEth(sock, true, out IrModuleStandIn m), m, ref ok, timeoutMs);
        }

        public static int IR_MUDP_GetIRCmdAfterLearn(int sock, ushort cmdNo)
        {
            lock (Sync) return StoreLearned(ReachEth(sock, true, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_MUDP_RunCommand(int sock, ushort cmdNo, byte ch)
        {
            lock (Sync) return RunCommand(ReachEth(sock, true, out IrModuleStandIn m), m, cmdNo, ch);
        }

        public static int IR_MUDP_EmitIrSignal(int sock, ushort cmdNo, byte ch)
        {
            lock (Sync) return EmitFromFlash(ReachEth(sock, true, out IrModuleStandIn m), m, cmdNo, ch);
        }

        public static int IR_MUDP_SetIRCmdSummary(int sock, ushort moduleIndex)
        {
            lock (Sync) return WriteSummary(ReachEth(sock, true, out IrModuleStandIn m), m);
        }

        public static int IR_MUDP_GetIRCmdSummary(int sock, ushort moduleIndex, ushort[] data, ushort len)
        {
            lock (Sync) return ReadSummary(ReachEth(sock, true, out IrModuleStandIn m), m, data, len);
        }

        public static int IR_MUDP_DLOneIRDataToModule(int sock, ushort cmdNo)
        {
            lock (Sync) return Download(ReachEth(sock, true, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_MUDP_LDOneIRDataToAPI(int sock, ushort cmdNo)
        {
            lock (Sync) return Load(ReachEth(sock, true, out IrModuleStandIn m), m, cmdNo);
        }

        public static int IR_MUDP_GetModbusRecvTimeout()
        {
            lock (Sync) return mudpTimeout;
        }

        public static int IR_MUDP_SetModbusRecvTimeout(ushort timeoutMs)
        {
            lock (Sync) mudpTimeout = timeoutMs;
            return OK;
        }

        // ---- Reaching the module. netID -1: a request with no net ID.

        static int ReachRtu(byte port, int netID, out IrModuleStandIn module)
        {
            module = IsComPort(port) ? ports[port].Module : null;
            if (module == null) return ERR_NO_SUCH_PORT;
            ComPort p = ports[port];
            if (!p.Open) return ERR_COM;
            if (!module.AnswersRtu(p.Baud, p.Data, p.Parity, p.Stop, netID))
            {
                Thread.Sleep(rtuTimeout);
                return ERR_TIMEOUT;
            }
            return OK;
        }

        /// <summary>TCP: the socket must be connected since the module's last boot (a dropped connection
        /// waits the receive timeout). UDP: each request goes to the socket's server address and net ID.</summary>
        static int ReachEth(int sock, bool udp, out IrModuleStandIn module)
        {
            module = ethModule;
            if (!sockets.TryGetValue(sock, out IrSocket s) || s.Udp != udp) return ERR_INVALID_SOCKET;
            if (!udp && s.ConnectedBoot < 0) return ERR_NOT_CONNECTED;
            if (udp ? ethModule.AnswersEth(s.ServerIP, s.NetID) : s.ConnectedBoot == ethModule.Boots) return OK;
            Thread.Sleep(udp ? mudpTimeout : mtcpTimeout);
            return ERR_TIMEOUT;
        }

        // ---- Requests, each run only once the module is reached (rc == OK)

        static int ModuleName(int rc, IrModuleStandIn m, ref ushort name)
        {
            if (rc == OK) name = m.Name;
            return rc;
        }

        static int GetEthSetting(int rc, IrModuleStandIn m, ref BasicSetParamsMTCP set)
        {
            if (rc == OK) set = m.Eth;
            return rc;
        }

        /// <summary>writeAction 0: no change; 1: apply and reboot; 2: apply at the next reboot.</summary>
        static int SetEthSetting(int rc, IrModuleStandIn m, BasicSetParamsMTCP set, byte writeAction)
        {
            if (rc != OK) return rc;
            if (writeAction > 2 || set.ucAddrType > 1 || !IsNetID(set.ucNetID)) return ERR_INVALID_PARAM;
            if (writeAction != 0) m.SetEth(set, writeAction == 1);
            return OK;
        }

        static int Reboot(int rc, IrModuleStandIn m)
        {
            if (rc == OK) m.Reboot();
            return rc;
        }

        static int LearnMode(int rc, IrModuleStandIn m, byte mode)
        {
            if (rc != OK) return rc;
            if (mode > 1) return ERR_INVALID_PARAM;
            m.SetLearnMode(mode == 1);
            return OK;
        }

        static int IsLearnOK(int rc, IrModuleStandIn m, ref ushort ok, int timeoutMs)
        {
            if (rc == OK) ok = (ushort)(m.WaitForSignal(timeoutMs) ? 1 : 0);
            return rc;
        }

        static int StoreLearned(int rc, IrModuleStandIn m, ushort cmdNo)
        {
            if (rc != OK) return rc;
            if (!IsCmdNo(cmdNo)) return ERR_INVALID_PARAM;
            byte[] signal = m.CapturedSignal();
            if (signal == null) return ERR_NO_LEARNED_SIGNAL;
            irData[cmdNo] = (byte[])signal.Clone();
            return OK;
        }

        static int RunCommand(int rc, IrModuleStandIn m, ushort cmdNo, byte ch)
        {
            if (rc != OK) return rc;
            if (!IsCmdNo(cmdNo)) return ERR_INVALID_PARAM;
            return irData[cmdNo] == null ? ERR_NO_IR_DATA : m.Emit(cmdNo, ch, irData[cmdNo]);
        }

        static int EmitFromFlash(int rc, IrModuleStandIn m, ushort cmdNo, byte ch)
        {
            if (rc != OK) return rc;
            if (!IsFlashCmdNo(m, cmdNo)) return ERR_CMD_PAST_FLASH_TOTAL;
            return m.FlashData[cmdNo] == null ? ERR_NO_IR_DATA : m.Emit(cmdNo, ch, m.FlashData[cmdNo]);
        }

        static int WriteSummary(int rc, IrModuleStandIn m)
        {
            if (rc == OK) summary.CopyTo(m.FlashSummary, 0);
            return rc;
        }

        static int ReadSummary(int rc, IrModuleStandIn m, ushort[] data, ushort len)
        {
            if (rc != OK) return rc;
            if (data == null || len > data.Length) return ERR_INVALID_PARAM;
            Array.Copy(m.FlashSummary, data, Math.Min((int)len, SummaryWords));
            return OK;
        }

        static int Download(int rc, IrModuleStandIn m, ushort cmdNo)
        {
            if (rc != OK) return rc;
            if (!IsFlashCmdNo(m, cmdNo)) return ERR_CMD_PAST_FLASH_TOTAL;
            m.FlashData[cmdNo] = (byte[])irData[cmdNo]?.Clone();
            return OK;
        }

        static int Load(int rc, IrModuleStandIn m, ushort cmdNo)
        {
            if (rc != OK) return rc;
            if (!IsFlashCmdNo(m, cmdNo)) return ERR_CMD_PAST_FLASH_TOTAL;
            irData[cmdNo] = (byte[])m.FlashData[cmdNo]?.Clone();
            return OK;
        }

        // ---- Helpers

        static bool IsCmdNo(ushort cmdNo) => cmdNo >= 1 && cmdNo <= MaxCmd;

        static bool IsFlashCmdNo(IrModuleStandIn m, ushort cmdNo) => cmdNo >= 1 && cmdNo <= m.FlashSummary[1];

        static bool IsComPort(byte port) => port >= 1 && port <= MaxComPort;

        static bool IsNetID(byte netID) => netID >= 1 && netID <= 247;

        /// <summary>Serial settings the module supports: baud index 6..10, 7 or 8 data bits, parity 0..2, 1 or 2 stop bits.</summary>
        static bool IsFrame(byte baudIndex, byte dataBits, byte parity, byte stopBits) =>
            baudIndex >= (byte)FRAME.BAUDRATE_INDEX.BRATE_9600 && baudIndex <= (byte)FRAME.BAUDRATE_INDEX.BRATE_115200
            && dataBits >= 7 && dataBits <= 8 && parity <= (byte)FRAME.PARITY_DEF.PARITY_EVEN
            && stopBits >= (byte)FRAME.STOPBITS_INDEX.STOPBITS_1 && stopBits <= (byte)FRAME.STOPBITS_INDEX.STOPBITS_2;

        /// <summary>Summary words [0] (devices) and [1] (total commands) within what the buffer holds.</summary>
        static bool IsSummaryCounts(ushort[] words) => words[0] <= MaxDevices && words[1] <= MaxCmd;

        static int NewSocket(IrSocket s)
        {
            sockets[nextSocket] = s;
            return nextSocket++;
        }

        static int CloseSocket(int sock, bool udp) =>
            sockets.TryGetValue(sock, out IrSocket s) && s.Udp == udp && sockets.Remove(sock) ? OK : ERR_INVALID_SOCKET;

        static bool IsLocalAddress(uint ip) => ReadNics().Any(n => n.Key == ip);

        /// <summary>This machine's IPv4 addresses (loopback too), first octet in the top byte, with the
        /// description of their network interface.</summary>
        static List<KeyValuePair<uint, string>> ReadNics() =>
            NetworkInterface.GetAllNetworkInterfaces()
                .SelectMany(nic => nic.GetIPProperties().UnicastAddresses
                    .Where(a => a.Address.AddressFamily == AddressFamily.InterNetwork)
                    .Select(a => a.Address.GetAddressBytes())
                    .Select(b => new KeyValuePair<uint, string>((uint)(b[0] << 24 | b[1] << 16 | b[2] << 8 | b[3]), nic.Description)))
                .ToList();

        static bool IsFileError(Exception e) =>
            e is IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException;
    }
}
