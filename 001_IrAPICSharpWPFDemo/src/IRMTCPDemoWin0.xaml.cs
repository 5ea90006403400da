/*
 * Drives an IR module over the network through IR_API_Class from one WPF window, with each button
 * handler making one or a few library calls and showing the result in message boxes or text boxes.
 * The path runs from choosing a network adapter and searching for modules, through creating a
 * socket and connecting, to reading or writing the module's network settings, then learning,
 * storing, transferring and sending IR commands. socketHandle is shared by every IR_MTCP_* call,
 * so a socket has to be created, and for module calls connected, before those buttons do anything
 * useful. IrCmdSummaryArr and IrCmdCurrTotalCmd hold a copy of the command summary (device count,
 * total command count, per-device counts), which the device dropdown, the refresh button and the
 * two worker threads read. IR commands are numbered from 1 across all devices in order, so combo
 * box indices become command numbers by adding one.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using IRAPI_Ns;
using System.Threading;

namespace IrAPI_CSharpWPFDemo
{
    /// <summary>
    /// IRMTCPDemoWin0.xaml 的互動邏輯
    /// </summary>
    public partial class IRMTCPDemoWin0 : Window
    {
        /// <summary>
        /// Handle returned by IR_MTCP_TCPNew or IR_MTCP_TCPNew1 and passed to every IR_MTCP_* call;
        /// it stays 0 until one of those two buttons is clicked.
        /// </summary>
        int																socketHandle = 0;
        byte															mbNetID = 1;
        /// <summary>
        /// Server address built from the four connect boxes in btnTCPConnect_Click, with the first
        /// box as the top byte.
        /// </summary>
        uint															serverIP = 0;
        /// <summary>
        /// Number of modules found by the last search; btnGetModuleInfo_Click refuses to run while
        /// it is 0 and accepts only indices below it.
        /// </summary>
        byte															moduleCnt = 0;

        /// <summary>
        /// Maps the output channel combo index to the value passed to the library: item "1" gives
        /// 1, "2" gives 2, "1 + 2" gives 3.
        /// </summary>
        byte[]															IROutputChArr = new byte[] { 1, 2, 3 };
        /// <summary>
        /// Device names for the preset list; only the first three entries are filled, so the other
        /// eight are null.
        /// </summary>
        string[]														deviceNameArr = new string[11];
        /// <summary>
        /// One name per command slot, indexed from 0 for command number 1; only the first six
        /// entries are filled.
        /// </summary>
        string[]														cmdNameArr = new string[512];
        int[]															irCmdQtyInDevice = new int[] { 1, 2, 3 };
        int																IrDeviceTotalQty = 3;
        /// <summary>
        /// Loop bound for DownloadIRProcess and LoadIRProcess; it starts at the six preset commands
        /// and is replaced whenever a summary is read or set.
        /// </summary>
        int																IrCmdCurrTotalCmd = 6;
        /// <summary>
        /// Local copy of the 13-entry summary: [0] device count, [1] total command count, [2] to
        /// [12] the command counts of devices 1 to 11.
        /// </summary>
        int[]															IrCmdSummaryArr = new int[13];

        /// <summary>
        /// Each click on the download or load button creates and starts a new thread and stores it
        /// in these fields.
        /// </summary>
        Thread															thDwLDIR;
        Thread															thLDIR;


        public IRMTCPDemoWin0()
        {
            InitializeComponent();
        }

        private void IRMTCPUtilWin0_Loaded(object sender, RoutedEventArgs e)
        {
            this.Height = 600;

            cboAddrType.Items.Clear();
            cboAddrType.Items.Add("Static");
            cboAddrType.Items.Add("DHCP");
            cboAddrType.SelectedIndex = 0;

            cboAddrType_S.Items.Clear();
            cboAddrType_S.Items.Add("Static");
            cboAddrType_S.Items.Add("DHCP");

            cboMBNetID1.Items.Clear();
            cboMBNetID.Items.Clear();
            cboMBNetID_S.Items.Clear();

            // Net ID choices 1 to 247; each combo index is the net ID minus one, which the connect
            // and settings handlers rely on when they add or subtract one.
            for (int i = 1; i < 248; i++)
            {
                cboMBNetID1.Items.Add(i.ToString());
                cboMBNetID.Items.Add(i.ToString());
                cboMBNetID_S.Items.Add(i.ToString());
            }
            cboMBNetID1.SelectedIndex = 0;
            cboMBNetID.SelectedIndex = 0;

            cboHwMode_S.Items.Clear();
            cboHwMode_S.Items.Add("OP");
            cboHwMode_S.Items.Add("Init/FW");

            // This combo's index (0, 1 or 2) is sent unchanged as the write action to
            // IR_MTCP_SetBasicSetting, so the order of these items matters.
            cboWriteAction.Items.Add("No Set");
            cboWriteAction.Items.Add("Set & Reboot");
            cboWriteAction.Items.Add("Set & No Reboot");
            cboWriteAction.SelectedIndex = 1;

            cboIRCmdNo.Items.Clear();
            cboIRCmdNo2.Items.Clear();

            // Command numbers 1 to 512, matching the 512 slots of cmdNameArr; here too index plus
            // one is the command number.
            for (int i = 1; i < 513; i++)
            {
                cboIRCmdNo.Items.Add(i.ToString());
                cboIRCmdNo2.Items.Add(i.ToString());
            }

            cboIRCmdNo.SelectedIndex = 0;
            cboIRCmdNo2.SelectedIndex = 0;

            cboIROutputCh.Items.Clear();
            cboIROutputCh.Items.Add("1");
            cboIROutputCh.Items.Add("2");
            cboIROutputCh.Items.Add("1 + 2");
            cboIROutputCh.SelectedIndex = 0;

            cboIROutputCh2.Items.Clear();
            cboIROutputCh2.Items.Add("1");
            cboIROutputCh2.Items.Add("2");
            cboIROutputCh2.Items.Add("1 + 2");
            cboIROutputCh2.SelectedIndex = 0;


            deviceNameArr[0] = "TV";
            deviceNameArr[1] = "Audio";
            deviceNameArr[2] = "A/C";

            cboDeviceName.Items.Clear();
            // Runs over all 11 entries; the null names of devices 4 to 11 concatenate as empty
            // text, giving items such as "4_".
            for (int i = 0; i < deviceNameArr.Length; i++)
            {
                cboDeviceName.Items.Add((i + 1).ToString() + "_" + deviceNameArr[i]);
            }
            cboDeviceName.SelectedIndex = 0;


            cmdNameArr[0] = "Power Toggle";
            cmdNameArr[1] = "Vol+";
            cmdNameArr[2] = "Vol-";
            cmdNameArr[3] = "Power Toggle";
            cmdNameArr[4] = "Temperature+";
            cmdNameArr[5] = "Wind Direction";

            cboIrCmdNameArr.Items.Clear();
            // The same holds for the 512 command names: items 7 to 512 read "7_", "8_" and so on.
            for (int i = 0; i < cmdNameArr.Length; i++)
            {
                cboIrCmdNameArr.Items.Add((i + 1).ToString() + "_" + cmdNameArr[i]);
            }
            cboIrCmdNameArr.SelectedIndex = 0;

            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            // Thirteen values: device count, total command count, then one count for each of 11
            // devices.
            ushort[] dataArr = new ushort[1 + 1 + 11];
            dataArr[0] = 3;
            IrCmdSummaryArr[0] = 3;     //Total devices
            dataArr[1] = 6;
            IrCmdSummaryArr[1] = 6;     //Total IR commands
            dataArr[2] = 1;
            IrCmdSummaryArr[2] = 1; //TV qty
            dataArr[3] = 2;
            IrCmdSummaryArr[3] = 2; //AV qty
            dataArr[4] = 3;
            IrCmdSummaryArr[4] = 3;     //A/C qty
            // Writes the preset summary (3 devices holding 1, 2 and 3 commands, 6 in total) into
            // the library buffer, matching the names written below and the IrCmdSummaryArr copy
            // used by the device dropdown.
            rtn = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, dataArr, (ushort) dataArr.Length);

            byte[] devArr = new byte[100];
            byte[] cmdArr = new byte[100];
            // Gives each preset command a slot number counted across devices: the TV command goes
            // to slot 1, the two Audio commands to slots 2 and 3, the three A/C commands to slots
            // 4, 5 and 6. Only the three devices handled by the switch get names here.
            for (int j = 0; j < dataArr[0]; j++)
            {
                switch (j)
                {
                    case 0:
                        for (int i = 0; i < dataArr[2]; i++)
                        {
                            devArr = Encoding.UTF8.GetBytes(deviceNameArr[j]);
                            cmdArr = Encoding.UTF8.GetBytes(cmdNameArr[i]);
                            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(i + 1), devArr, (ushort)devArr.Length, cmdArr, (ushort)cmdArr.Length);
                        }
                        break;
                    case 1:
                        for (int i = 0; i < dataArr[3]; i++)
                        {
                            devArr = Encoding.UTF8.GetBytes(deviceNameArr[j]);
                            // Offset by the TV count, so Audio reads cmdNameArr[1] and [2] and
                            // writes slots 2 and 3.
                            cmdArr = Encoding.UTF8.GetBytes(cmdNameArr[i + dataArr[2]]);
                            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(i + dataArr[2] + 1), devArr, (ushort)devArr.Length, cmdArr, (ushort)cmdArr.Length);
                        }
                        break;
                    case 2:
                        for (int i = 0; i < dataArr[4]; i++)
                        {
                            devArr = Encoding.UTF8.GetBytes(deviceNameArr[j]);
                            // Offset by both earlier counts (1 + 2 = 3), so A/C reads
                            // cmdNameArr[3] to [5] and writes slots 4 to 6.
                            cmdArr = Encoding.UTF8.GetBytes(cmdNameArr[i + dataArr[2] + dataArr[3]]);
                            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(i + dataArr[2] + dataArr[3] + 1), devArr, (ushort)devArr.Length, cmdArr, (ushort)cmdArr.Length);
                        }
                        break;
                }
            }

            cboModuleInfoIndex.Items.Clear();
            // Offers search result indices 0 to 9; btnGetModuleInfo_Click still rejects any index
            // at or above moduleCnt.
            for (int i = 0; i < 10; i++)
            {
                cboModuleInfoIndex.Items.Add(i.ToString());
            }
            cboModuleInfoIndex.SelectedIndex = 0;

            // White means no learned data for the selected command; the selection handlers switch
            // it to red when the library reports data.
            Rect1.Fill = new System.Windows.Media.SolidColorBrush(Colors.White);
        }

        private void btnGetInterfaces_Click(object sender, RoutedEventArgs e)
        {
            int nics = 0;
            // Returns the adapter count through ref; the loop below queries each adapter by its
            // index.
            IR_API_Class.IR_ChkNIC(ref nics);
            MessageBox.Show("Number of NICs = " + nics.ToString(), "Check NIC");

            // 133-byte buffer for the adapter description; pStrlen returns how many of its bytes
            // are valid, and only that many are decoded.
            byte[] description = new byte[1 + 128 + 4];
            int pStrlen = 0;
            uint nicIPAddr = 0;

            byte nicIPAddrByte0;
            byte nicIPAddrByte1;
            byte nicIPAddrByte2;
            byte nicIPAddrByte3;
            string msg;
            for (int i = 0; i < nics; i++)
            {
                IR_API_Class.IR_GetNICInfo((byte)i, description, description.Length, ref pStrlen, ref nicIPAddr);
                // The address holds the first octet in its top byte, so 0x0A000005 splits into 10,
                // 0, 0 and 5.
                nicIPAddrByte0 = (byte)(nicIPAddr >> 24);
                nicIPAddrByte1 = (byte)(nicIPAddr >> 16);
                nicIPAddrByte2 = (byte)(nicIPAddr >> 8);
                nicIPAddrByte3 = (byte)(nicIPAddr);

                msg = string.Format("NIC IPAddr = 0x" + nicIPAddr.ToString("X") + " := " + nicIPAddrByte0.ToString() + "." + nicIPAddrByte1.ToString() + "." + nicIPAddrByte2.ToString() + "." + nicIPAddrByte3.ToString()
                    + "\n\rNIC Description = {0}"
                    + "\n\r"
                    + "\n\rIs this IP address of NIC for IR module connection?"
                    , System.Text.Encoding.ASCII.GetString(description, 0, pStrlen));

                MessageBoxResult rtn = MessageBox.Show(msg, "Check IP Address of Network Adapter", MessageBoxButton.YesNo, MessageBoxImage.Asterisk);
                // Yes copies this adapter's address into the NIC boxes and stops asking, so later
                // adapters are not offered; No moves on to the next one.
                if (rtn == MessageBoxResult.Yes)
                {
                    txtIPNICByte0.Text = nicIPAddrByte0.ToString();
                    txtIPNICByte1.Text = nicIPAddrByte1.ToString();
                    txtIPNICByte2.Text = nicIPAddrByte2.ToString();
                    txtIPNICByte3.Text = nicIPAddrByte3.ToString();
                    break;
                }
            }
        }

        private void btnSearchModule_Click(object sender, RoutedEventArgs e)
        {
            moduleCnt = 0;
            uint nicIP = 0xC0A801FC;          //192.168.1.252


            // Builds the adapter address from the four NIC boxes, first box in the top byte.
            // uint.Parse throws on an empty or non-numeric box and nothing here catches it; a
            // value above 255 is not rejected and its extra bits spill into the next byte up.
            nicIP = (uint.Parse(txtIPNICByte0.Text) << 24)
                        | (uint.Parse(txtIPNICByte1.Text) << 16)
                        | (uint.Parse(txtIPNICByte2.Text) << 8)
                        | uint.Parse(txtIPNICByte3.Text);

            // moduleCnt is overwritten with the search result, which then gates
            // btnGetModuleInfo_Click.
            IR_API_Class.IR_EthSearchModules(nicIP, ref moduleCnt, 500);
            MessageBox.Show("Number of IR modules = " + moduleCnt.ToString());
        }

        private void btnGetModuleInfo_Click(object sender, RoutedEventArgs e)
        {
            if (moduleCnt == 0)
            {
                MessageBox.Show("No modules found!\nClick the \"Search IR-712-MTCP\" first.", "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            // The combo offers 0 to 9, but only indices below moduleCnt pass; with two modules
            // found, only 0 and 1 are accepted.
            ushort index = ushort.Parse(cboModuleInfoIndex.Text);
            if (index >= moduleCnt)
            {
                MessageBox.Show("Number of IR modules = " + moduleCnt.ToString(), "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }
            IR_API_Class.SearchRespEth respData = new IR_API_Class.SearchRespEth();

            IR_API_Class.IR_EthGetSearchModuleInfo(index, ref respData);

            // IR_712_MTCP is the module index the search response uses for this model, the same
            // value used as moduleIndex in the summary calls.
            if (respData.ucModIndex == (byte)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP) txtModuleName_S.Text = "IR-712-MTCP";
            else txtModuleName_S.Text = "???";


            // 0 selects "Static" and 1 selects "DHCP", following the item order set in the Loaded
            // handler; any other value clears the selection.
            switch (respData.ucAddrType)
            {
                case 0: cboAddrType_S.SelectedIndex = 0; break;
                case 1: cboAddrType_S.SelectedIndex = 1; break;
                default: cboAddrType_S.SelectedIndex = -1; break;
            }

            txtIPByte0_S.Text = ((byte)(respData.ulIPAddr >> 24)).ToString();
            txtIPByte1_S.Text = ((byte)(respData.ulIPAddr >> 16)).ToString();
            txtIPByte2_S.Text = ((byte)(respData.ulIPAddr >> 8)).ToString();
            txtIPByte3_S.Text = ((byte)(respData.ulIPAddr)).ToString();

            // Copies the found address into the connect boxes, so btnTCPConnect_Click targets this
            // module without retyping it.
            txtIPConnByte0.Text = txtIPByte0_S.Text;
            txtIPConnByte1.Text = txtIPByte1_S.Text;
            txtIPConnByte2.Text = txtIPByte2_S.Text;
            txtIPConnByte3.Text = txtIPByte3_S.Text;

            txtMaskByte0_S.Text = ((byte)(respData.ulMaskAddr >> 24)).ToString();
            txtMaskByte1_S.Text = ((byte)(respData.ulMaskAddr >> 16)).ToString();
            txtMaskByte2_S.Text = ((byte)(respData.ulMaskAddr >> 8)).ToString();
            txtMaskByte3_S.Text = ((byte)(respData.ulMaskAddr)).ToString();

            txtGWByte0_S.Text = ((byte)(respData.ulGWAddr >> 24)).ToString();
            txtGWByte1_S.Text = ((byte)(respData.ulGWAddr >> 16)).ToString();
            txtGWByte2_S.Text = ((byte)(respData.ulGWAddr >> 8)).ToString();
            txtGWByte3_S.Text = ((byte)(respData.ulGWAddr)).ToString();

            // Net ID n selects item n - 1; a net ID of 0 gives -1, which clears the selection.
            cboMBNetID_S.SelectedIndex = respData.ucNetID - 1;
            cboMBNetID1.SelectedIndex = respData.ucNetID - 1;

            txtIdleTOut_S.Text = respData.ulIdleTOut.ToString();
            // The firmware version uses the low three bytes, e.g. 0x010203 shows as "1.2.3"; the
            // top byte is not shown.
            txtFwVer_S.Text = ((byte)(respData.ulFwVer >> 16)).ToString() + "."
                            + ((byte)(respData.ulFwVer >> 8)).ToString() + "."
                            + ((byte)(respData.ulFwVer)).ToString();

            //Initialize/FW-update mode
            if (respData.ucHwMode == 0) cboHwMode_S.SelectedIndex = 0;
            else cboHwMode_S.SelectedIndex = 1;

            // The MAC address sits in the low 48 bits with its first byte at bits 40 to 47; each
            // byte is shown as two lowercase hex digits, so 10 shows as "0a".
            txtMACByte0_S.Text = ((byte)(respData.dwlMacAddr >> 40)).ToString("x2");
            txtMACByte1_S.Text = ((byte)(respData.dwlMacAddr >> 32)).ToString("x2");
            txtMACByte2_S.Text = ((byte)(respData.dwlMacAddr >> 24)).ToString("x2");
            txtMACByte3_S.Text = ((byte)(respData.dwlMacAddr >> 16)).ToString("x2");
            txtMACByte4_S.Text = ((byte)(respData.dwlMacAddr >> 8)).ToString("x2");
            txtMACByte5_S.Text = ((byte)(respData.dwlMacAddr)).ToString("x2");
        }

        private void btnClearInfoCtrls_Click(object sender, RoutedEventArgs e)
        {
            cboAddrType_S.SelectedIndex = -1;
            txtModuleName_S.Text = String.Empty;
            txtIPByte0_S.Text = String.Empty;
            txtIPByte1_S.Text = String.Empty;
            txtIPByte2_S.Text = String.Empty;
            txtIPByte3_S.Text = String.Empty;
            txtMaskByte0_S.Text = String.Empty;
            txtMaskByte1_S.Text = String.Empty;
            txtMaskByte2_S.Text = String.Empty;
            txtMaskByte3_S.Text = String.Empty;
            txtGWByte0_S.Text = String.Empty;
            txtGWByte1_S.Text = String.Empty;
            txtGWByte2_S.Text = String.Empty;
            txtGWByte3_S.Text = String.Empty;
            // Resets to the first net ID (1) instead of clearing, unlike the other two combos
            // here.
            cboMBNetID_S.SelectedIndex = 0;
            txtIdleTOut_S.Text = String.Empty;
            cboHwMode_S.SelectedIndex = -1;
            txtMACByte0_S.Text = String.Empty;
            txtMACByte1_S.Text = String.Empty;
            txtMACByte2_S.Text = String.Empty;
            txtMACByte3_S.Text = String.Empty;
            txtMACByte4_S.Text = String.Empty;
            txtMACByte5_S.Text = String.Empty;
        }

        private void btnTCPNew_Click(object sender, RoutedEventArgs e)
        {
            // TCPNew takes no adapter address, while TCPNew1 below takes the one in the NIC boxes;
            // both replace socketHandle, so the handler keeps no reference to any earlier handle.
            socketHandle = IR_API_Class.IR_MTCP_TCPNew();
            MessageBox.Show("Socket handle = " + socketHandle.ToString());
        }

        private void btnTCPNew1_Click(object sender, RoutedEventArgs e)
        {
            uint nicIP = 0xC0A801FC;          //192.168.1.252, default for searching IR module from IR factory, 
            nicIP = (uint.Parse(txtIPNICByte0.Text) << 24)
                        | (uint.Parse(txtIPNICByte1.Text) << 16)
                        | (uint.Parse(txtIPNICByte2.Text) << 8)
                        | uint.Parse(txtIPNICByte3.Text);

            socketHandle = IR_API_Class.IR_MTCP_TCPNew1(nicIP);
            MessageBox.Show("Socket handle = " + socketHandle.ToString());
        }

        private void btnTCPConnect_Click(object sender, RoutedEventArgs e)
        {
            // Same byte order as the NIC boxes: box 0 becomes the top byte, box 3 the lowest.
            serverIP = uint.Parse(txtIPConnByte3.Text)
                        | (uint.Parse(txtIPConnByte2.Text) << 8)
                        | (uint.Parse(txtIPConnByte1.Text) << 16)
                        | (uint.Parse(txtIPConnByte0.Text) << 24);

            // The net ID is combo index plus one, so index 0 sends 1. A return of 0 means
            // connected and 45 is reported as a timeout; every other code gets the generic error
            // message.
            int rtn = IR_API_Class.IR_MTCP_Connect(socketHandle, serverIP, (byte)(cboMBNetID1.SelectedIndex + 1), ushort.Parse(txtConnTout.Text));
            if (rtn == 0) MessageBox.Show("Connect to IR-712-MTCP successfully!", "Connection");
            else if (rtn == 45) MessageBox.Show("Failed to connect to IR-712-MTCP!", "Timeout");
            else MessageBox.Show("Function error!", "Error");
        }

        private void btnCloseTCPSocket_Click(object sender, RoutedEventArgs e)
        {
            // Closes the handle in socketHandle; the field keeps its old value afterwards.
            int rtn = IR_API_Class.IR_MTCP_TCPClose(socketHandle);
            if (rtn == 0) MessageBox.Show("Disconnect & Close OK.");
            else MessageBox.Show("Disconnect & Close failed.");
        }

        private void btnChkModuleName_Click(object sender, RoutedEventArgs e)
        {
            ushort modIdx = 0;

            int rtn = IR_API_Class.IR_MTCP_ChkModuleName(socketHandle, ref modIdx);
            // The text is set only on a match; for any other module index, or when the call fails,
            // the box keeps its previous text.
            if (modIdx == (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP) txtModuleIndex.Text = "IR-712-MTCP";
        }

        private void btnMTCPGetBasicSettings_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;

            IR_API_Class.BasicSetParamsMTCP reqData = new IR_API_Class.BasicSetParamsMTCP();

            // byte.Parse throws if the net ID combo shows no text.
            mbNetID = byte.Parse(cboMBNetID1.Text);
            rtn = IR_API_Class.IR_MTCP_GetBasicSetting(socketHandle, ref reqData);
            
            // The controls are filled only on a 0 return; on failure they keep what they showed
            // before.
            if (rtn == 0)
            {
                switch (reqData.ucAddrType)
                {
                    case 0: cboAddrType.SelectedIndex = 0; break;
                    case 1: cboAddrType.SelectedIndex = 1; break;
                    default: cboAddrType.SelectedIndex = -1; break;
                }

                txtIPByte0.Text = ((byte)(reqData.ulIPAddr >> 24)).ToString();
                txtIPByte1.Text = ((byte)(reqData.ulIPAddr >> 16)).ToString();
                txtIPByte2.Text = ((byte)(reqData.ulIPAddr >> 8)).ToString();
                txtIPByte3.Text = ((byte)(reqData.ulIPAddr)).ToString();

                txtMaskByte0.Text = ((byte)(reqData.ulMaskAddr >> 24)).ToString();
                txtMaskByte1.Text = ((byte)(reqData.ulMaskAddr >> 16)).ToString();
                txtMaskByte2.Text = ((byte)(reqData.ulMaskAddr >> 8)).ToString();
                txtMaskByte3.Text = ((byte)(reqData.ulMaskAddr)).ToString();

                txtGWByte0.Text = ((byte)(reqData.ulGWAddr >> 24)).ToString();
                txtGWByte1.Text = ((byte)(reqData.ulGWAddr >> 16)).ToString();
                txtGWByte2.Text = ((byte)(reqData.ulGWAddr >> 8)).ToString();
                txtGWByte3.Text = ((byte)(reqData.ulGWAddr)).ToString();

                // Same mapping as in the module info handler: net ID n selects item n - 1.
                cboMBNetID.SelectedIndex = reqData.ucNetID - 1;

                txtIdleTOut.Text = reqData.ulIdleTOut.ToString();
                txtGapTime.Text = reqData.usGapTime.ToString();                                  //default value is 72

                MessageBox.Show("Get Basic Settings OK", "OK");
            }
            else MessageBox.Show("Error in IR_MTCP_GetBasicSetting()", "Fail");
        }

        private void btnMTCPSetBasicSettings_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            uint IPAddr = 0;
            // The write-action index is sent as the action code, so a selection is required before
            // anything is built.
            if (cboWriteAction.SelectedIndex == -1)
            {
                MessageBox.Show("Please select \"Set Options\" combobox first!", "Warning",MessageBoxButton.OK,  MessageBoxImage.Warning);
                return;
            }

            IR_API_Class.BasicSetParamsMTCP reqData = new IR_API_Class.BasicSetParamsMTCP();

            // Index 0 sends Static and 1 sends DHCP; with nothing selected, -1 cast to byte sends
            // 255.
            reqData.ucAddrType = (byte)cboAddrType.SelectedIndex;
            // Each address is put together from its four boxes with box 0 as the top byte, e.g.
            // 255, 255, 0, 0 gives 0xFFFF0000. Any empty or non-numeric box throws before anything
            // is sent.
            IPAddr = uint.Parse(txtIPByte3.Text)
                        | (uint.Parse(txtIPByte2.Text) << 8)
                        | (uint.Parse(txtIPByte1.Text) << 16)
                        | (uint.Parse(txtIPByte0.Text) << 24);
            reqData.ulIPAddr = IPAddr;

            IPAddr = uint.Parse(txtMaskByte3.Text)
                        | (uint.Parse(txtMaskByte2.Text) << 8)
                        | (uint.Parse(txtMaskByte1.Text) << 16)
                        | (uint.Parse(txtMaskByte0.Text) << 24);
            reqData.ulMaskAddr = IPAddr;

            IPAddr = uint.Parse(txtGWByte3.Text)
                        | (uint.Parse(txtGWByte2.Text) << 8)
                        | (uint.Parse(txtGWByte1.Text) << 16)
                        | (uint.Parse(txtGWByte0.Text) << 24);
            reqData.ulGWAddr = IPAddr;

            reqData.ucNetID = (byte) (cboMBNetID.SelectedIndex + 1);
            reqData.ulIdleTOut = uint.Parse(txtIdleTOut.Text);
            reqData.usGapTime = ushort.Parse(txtGapTime.Text);

            // The combo index (0, 1 or 2) goes out as the write action, in the order the items
            // were added on load.
            rtn = IR_API_Class.IR_MTCP_SetBasicSetting(socketHandle, reqData, (byte)cboWriteAction.SelectedIndex);
            if (rtn != 0) MessageBox.Show("Set error", "Error");
            else
            {
                MessageBox.Show("Set OK", "OK");

                // Only after "Set & Reboot" succeeds are the new address and net ID copied into
                // the connect controls, so the next Connect uses them; the other two actions leave
                // those controls as they were.
                switch (cboWriteAction.SelectedIndex)
                {
                    case 1:
                        txtIPConnByte0.Text = txtIPByte0.Text;
                        txtIPConnByte1.Text = txtIPByte1.Text;
                        txtIPConnByte2.Text = txtIPByte2.Text;
                        txtIPConnByte3.Text = txtIPByte3.Text;
                        cboMBNetID1.SelectedIndex = cboMBNetID.SelectedIndex;
                        break;
                    default:
                        break;
                }
            }
        }

        private void btnClearSetting_Click(object sender, RoutedEventArgs e)
        {
            cboAddrType.SelectedIndex = 0;
            txtIPByte0.Text = string.Empty;
            txtIPByte1.Text = string.Empty;
            txtIPByte2.Text = string.Empty;
            txtIPByte3.Text = string.Empty;
            txtMaskByte0.Text = string.Empty;
            txtMaskByte1.Text = string.Empty;
            txtMaskByte2.Text = string.Empty;
            txtMaskByte3.Text = string.Empty;
            txtGWByte0.Text = string.Empty;
            txtGWByte1.Text = string.Empty;
            txtGWByte2.Text = string.Empty;
            txtGWByte3.Text = string.Empty;
            cboMBNetID.SelectedIndex = 0;
            txtIdleTOut.Text = string.Empty;
            txtGapTime.Text = string.Empty;
        }

        private void txtBasicSettingDefault_Click(object sender, RoutedEventArgs e)
        {
            // Fills sample values only; nothing reaches the module until the Set button is
            // clicked.
            cboAddrType.SelectedIndex = 0;
            txtIPByte0.Text = "192";
            txtIPByte1.Text = "168";
            txtIPByte2.Text = "255";
            txtIPByte3.Text = "1";
            txtMaskByte0.Text = "255";
            txtMaskByte1.Text = "255";
            txtMaskByte2.Text = "0";
            txtMaskByte3.Text = "0";
            txtGWByte0.Text = "192";
            txtGWByte1.Text = "168";
            txtGWByte2.Text = "0";
            txtGWByte3.Text = "254";
            cboMBNetID.SelectedIndex = 0;
            txtIdleTOut.Text = "0";
            txtGapTime.Text = "72";
        }

        private void btnReboot_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MTCP_RebootIRModule(socketHandle);
            MessageBox.Show("Reboot Module return = " +rtn.ToString());
        }

        private void btnGetIRCmdSummaryBuff_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] dataArr = new ushort[1 + 1 + 11];
            string tmpStr = string.Empty;

            // Reads the summary held in the library buffer, not the one in the module; moduleIndex
            // selects the layout for this model.
            rtn = IR_API_Class.IR_GetIRCmdSummaryBuffer(moduleIndex, dataArr, (ushort)dataArr.Length);
            // Joins the values with "-", e.g. 3-6-1-2-3-0-0-0-0-0-0-0-0 for the preset summary,
            // and mirrors each one into IrCmdSummaryArr so the device dropdown and the refresh
            // button use the new counts.
            for (int i = 0; i < dataArr.Length; i++)
            {
                if (i == dataArr.Length - 1) tmpStr += dataArr[i].ToString();
                else tmpStr += dataArr[i].ToString() + "-";

                IrCmdSummaryArr[i] = dataArr[i];
            }

            txtDeviceQty_G.Text = dataArr[0].ToString();
            // These fields are updated whatever value rtn holds.
            IrDeviceTotalQty = dataArr[0];

            txtIRCmdQtyTotal_G.Text = dataArr[1].ToString();
            IrCmdCurrTotalCmd = dataArr[1];

            txtIRCmdQtyDevice1_G.Text = dataArr[2].ToString();
            txtIRCmdQtyDevice2_G.Text = dataArr[3].ToString();
            txtIRCmdQtyDevice3_G.Text = dataArr[4].ToString();
            txtIRCmdQtyDevice4_G.Text = dataArr[5].ToString();
            txtIRCmdQtyDevice5_G.Text = dataArr[6].ToString();
            txtIRCmdQtyDevice6_G.Text = dataArr[7].ToString();
            txtIRCmdQtyDevice7_G.Text = dataArr[8].ToString();
            txtIRCmdQtyDevice8_G.Text = dataArr[9].ToString();
            txtIRCmdQtyDevice9_G.Text = dataArr[10].ToString();
            txtIRCmdQtyDevice10_G.Text = dataArr[11].ToString();
            txtIRCmdQtyDevice11_G.Text = dataArr[12].ToString();

            MessageBox.Show(tmpStr, "Get dataArr");
        }

        private void btnSetIRCmdSummaryBuff_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] dataArr = new ushort[1 + 1 + 11];
            string tmpStr = string.Empty;

            // ushort.Parse throws on an empty box, so all thirteen boxes need numbers; the total
            // and device count boxes are normally filled by txtIRCmdQtyDevice1_TextChanged.
            dataArr[0] = ushort.Parse(txtDeviceQty.Text);
            // The two totals change before the library call and stay changed whatever it returns.
            IrDeviceTotalQty = dataArr[0];

            dataArr[1] = ushort.Parse(txtIRCmdQtyTotal.Text);
            IrCmdCurrTotalCmd = dataArr[1];

            dataArr[2] = ushort.Parse(txtIRCmdQtyDevice1.Text);
            dataArr[3] = ushort.Parse(txtIRCmdQtyDevice2.Text);
            dataArr[4] = ushort.Parse(txtIRCmdQtyDevice3.Text);
            dataArr[5] = ushort.Parse(txtIRCmdQtyDevice4.Text);
            dataArr[6] = ushort.Parse(txtIRCmdQtyDevice5.Text);
            dataArr[7] = ushort.Parse(txtIRCmdQtyDevice6.Text);
            dataArr[8] = ushort.Parse(txtIRCmdQtyDevice7.Text);
            dataArr[9] = ushort.Parse(txtIRCmdQtyDevice8.Text);
            dataArr[10] = ushort.Parse(txtIRCmdQtyDevice9.Text);
            dataArr[11] = ushort.Parse(txtIRCmdQtyDevice10.Text);
            dataArr[12] = ushort.Parse(txtIRCmdQtyDevice11.Text);

            rtn = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, dataArr, (ushort)dataArr.Length);            

            for (int i = 0; i < dataArr.Length; i++)
            {
                // Each value is shown as four hex digits, so a count of 12 appears as "000C".
                tmpStr = tmpStr + dataArr[i].ToString("X4") + " ";
                IrCmdSummaryArr[i] = dataArr[i];
            }
            MessageBox.Show(tmpStr, "Set IR Cmd Summary to the library buffer.");
        }

        private void btnGetIrDevCmdNameInBuffer_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            byte[] deviceBuff = new byte[100];
            byte[] cmdBuff = new byte[100];
            ushort deviceBuffLen = 0;
            ushort cmdBuffLen = 0;

            // The slot number is the cboIRCmdNo2 index plus one. The returned lengths mark how
            // much of each 100-byte buffer to decode; a length of 0 yields an empty string.
            rtn = IR_API_Class.IR_GetIrDevCmdNameInBuffer((ushort)(cboIRCmdNo2.SelectedIndex + 1), deviceBuff, (ushort)(deviceBuff.Length), ref deviceBuffLen, cmdBuff, (ushort)cmdBuff.Length, ref cmdBuffLen);
            txtIRDevNameGet.Text = Encoding.UTF8.GetString(deviceBuff, 0, deviceBuffLen);
            txtIRCmdNameGet.Text = Encoding.UTF8.GetString(cmdBuff, 0, cmdBuffLen);
        }

        private void btnSetIrDevCmdNameInBuffer_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            // Names are sent as UTF-8 bytes with their byte length, so a non-ASCII character
            // counts for more than one byte.
            byte[] deviceBuff = Encoding.UTF8.GetBytes(txtIRDevNameSet.Text);
            byte[] cmdBuff = Encoding.UTF8.GetBytes(txtIRCmdNameSet.Text);

            // Writes to the slot chosen in cboIRCmdNo2, the same combo the Get button reads from.
            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(cboIRCmdNo2.SelectedIndex + 1), deviceBuff, (ushort)deviceBuff.Length, cmdBuff, (ushort)cmdBuff.Length);
        }

        private void cboDeviceName_DropDownClosed(object sender, EventArgs e)
        {
            ComboBox cbo = sender as ComboBox;

            int startIdx = 0;
            // Finds the first command of the chosen device by adding the counts of all earlier
            // devices. With counts 1, 2, 3 and the third device chosen, startIdx is 1 + 2 = 3,
            // which selects "4_Power Toggle", command number 4.
            for (int i = 0; i < cbo.SelectedIndex; i++)
            {
                startIdx += IrCmdSummaryArr[i + 2];
            }
            // Setting SelectedIndex also raises cboIrCmdNameArr_SelectionChanged, which updates
            // Rect1.
            cboIrCmdNameArr.SelectedIndex = startIdx;
        }

        private void cboIrCmdNameArr_DropDownClosed(object sender, EventArgs e)
        {
            int rtn = 0;
            
            // The command number is the combo index plus one. Only a return of exactly 1 turns the
            // rectangle red; 0 and any other code leave it white.
            rtn = IR_API_Class.IR_ChkIrDataExistInBuffer((ushort)(cboIrCmdNameArr.SelectedIndex + 1));
            if (rtn == 1) Rect1.Fill = new System.Windows.Media.SolidColorBrush(Colors.Red);
            else Rect1.Fill = new System.Windows.Media.SolidColorBrush(Colors.White);
        }

        private void cboIrCmdNameArr_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int rtn = 0;
            // Runs on every selection change, including ones made from code, so the indicator
            // follows programmatic selections too.
            rtn = IR_API_Class.IR_ChkIrDataExistInBuffer((ushort)(cboIrCmdNameArr.SelectedIndex + 1));
            if (rtn == 1) Rect1.Fill = new System.Windows.Media.SolidColorBrush(Colors.Red);
            else Rect1.Fill = new System.Windows.Media.SolidColorBrush(Colors.White);
        }

        private void btnRefreshIRDevCmdNameInLibBuf_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            byte[] deviceBuff = new byte[100];
            byte[] cmdBuff = new byte[100];
            ushort deviceBuffLen = 0;
            ushort cmdBuffLen = 0;
            ushort globalDevCmdIdx = 0;

            // Refreshes IrCmdSummaryArr from the library buffer first, because the loops below
            // take their counts from it; that call also shows its own message box.
            btnGetIRCmdSummaryBuff_Click(sender, e);

            cboDeviceName.Items.Clear();
            cboIrCmdNameArr.Items.Clear();

            // The counts for device i sit at IrCmdSummaryArr[i + 2], so device counts up to 11 fit
            // the 13-entry array.
            for (int i = 0; i < IrCmdSummaryArr[0]; i++)
            {
                // Command names are read with a running 1-based index across all devices; the
                // device name taken after the inner loop comes from that device's last command. A
                // device with zero commands therefore shows no name.
                deviceBuffLen = 0;
                for (int j = 0; j < IrCmdSummaryArr[i + 2]; j++)
                {
                    rtn = IR_API_Class.IR_GetIrDevCmdNameInBuffer(++globalDevCmdIdx, deviceBuff, (ushort)(deviceBuff.Length), ref deviceBuffLen, cmdBuff, (ushort)cmdBuff.Length, ref cmdBuffLen);
                    // Each command item uses the running number, so with counts 1, 2, 3 the items
                    // run from 1_ to 6_ in device order.
                    cboIrCmdNameArr.Items.Add(globalDevCmdIdx.ToString() + "_" + Encoding.UTF8.GetString(cmdBuff, 0, cmdBuffLen));
                }

                cboDeviceName.Items.Add((i + 1).ToString() + "_" + Encoding.UTF8.GetString(deviceBuff, 0, deviceBuffLen));
            }

            // Selects the first item of both lists only when both have entries; setting the
            // command index also raises its SelectionChanged.
            if (cboDeviceName.Items.Count != 0 && cboIrCmdNameArr.Items.Count != 0)
            {
                cboIrCmdNameArr.SelectedIndex = cboDeviceName.SelectedIndex = 0;
            }

            
        }

        private void btnMTcpLrnON_Click(object sender, RoutedEventArgs e)
        {
            // 1 turns learning mode on and the OFF button sends 0; only a nonzero return is
            // reported.
            int rtn = IR_API_Class.IR_MTCP_LrnModeSet(socketHandle, 1);
            if (rtn != 0) MessageBox.Show("IR-Learn-ON failed", "Error");
        }

        private void btnMTcpLrnOFF_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MTCP_LrnModeSet(socketHandle, 0);
            if (rtn != 0) MessageBox.Show("IR-Learn-OFF failed", "Error");
        }

        private void btnIsLearnOK_Click(object sender, RoutedEventArgs e)
        {
            ushort isRcvOK = 0;
            // The timeout is parsed from txtRecvTout as an int. isRcvOK of 1 is reported as OK and
            // any other value as not OK, and the raw return code is shown separately.
            int rtn = IR_API_Class.IR_MTCP_IsIRLearnOK(socketHandle, ref isRcvOK, int.Parse(txtRecvTout.Text));
            txtIsLrnOKRtn.Text = rtn.ToString();

            MessageBox.Show("Is IR-Learning OK? => " + (isRcvOK == 1 ? "OK" : "Not OK"), "Is IR learning OK?");
        }

        private void btnGetIRCmdAfterLrn_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            int cmdIndex = cboIrCmdNameArr.SelectedIndex;

            // Stores the learned signal into the command chosen in cboIrCmdNameArr, numbered from
            // 1.
            rtn = IR_API_Class.IR_MTCP_GetIRCmdAfterLearn(socketHandle, (ushort)(cmdIndex + 1));
            if (rtn == 0)
            {
                // Re-runs the existence check so the rectangle turns red for the command just
                // filled; that handler ignores its arguments.
                cboIrCmdNameArr_DropDownClosed(sender, e);
                MessageBox.Show("Call IR_MTCP_GetIRCmdAfterLearn() OK.", "OK");
            }
            else MessageBox.Show("Error in calling IR_MTCP_GetIRCmdAfterLearn()", "Error");
        }

        private void btnRunCmd_Click(object sender, RoutedEventArgs e)
        {
            // Uses the selected command name and the first channel combo; btnEmitIRCmd_Click uses
            // the plain number combo and the second channel combo instead.
            int rtn = IR_API_Class.IR_MTCP_RunCommand(socketHandle, (ushort)(cboIrCmdNameArr.SelectedIndex + 1), IROutputChArr[cboIROutputCh.SelectedIndex]);

            if (rtn != 0) MessageBox.Show("Error in calling IR_MTCP_RunCommand()", "Error");
        }

        private void btnClearOneIRDataInLib_Click(object sender, RoutedEventArgs e)
        {
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP; int rtn = 0;
            int cmdIndex = cboIrCmdNameArr.SelectedIndex;

            // Clears the selected command in the library; the indicator is refreshed afterwards
            // whatever the result.
            rtn = IR_API_Class.IR_ClearOneIRLrnDataInAPI((ushort)(cmdIndex + 1), moduleIndex);
            if (rtn != 0) MessageBox.Show("IR_ClearOneIRLrnDataInAPI() return error code = " + rtn.ToString(), "IR_ClearOneIRLrnDataInAPI Error");
            cboIrCmdNameArr_DropDownClosed(sender, e);

        }

        private void btnSetIRCmdSummary_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;

            MessageBoxResult result = MessageBox.Show("Before pressing this button, press the \"btnSetIRCmdSummaryBuff\" button in advance in group Step 4 to update the IR cmd summary if necessary. \nThis button will write the IR command summary in the library buffer \nto the flash memory of the IR module.\nAre you sure to proceed?\n"
                , "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning);
            // Only Yes continues.
            if (result == MessageBoxResult.No) return;

            // Pushes the summary boxes into the library buffer first, so the module receives what
            // the boxes show; a parse error there throws before anything is written to the module.
            btnSetIRCmdSummaryBuff_Click(sender, e);

            // Writes the library buffer's summary to the module's flash through the open socket;
            // the return code is shown as is.
            rtn = IR_API_Class.IR_MTCP_SetIRCmdSummary(socketHandle, moduleIndex);
            txtSetIRCmdSummaryRtn.Text = rtn.ToString();
        }

        private void btnDLOneIRDataToModule_Click(object sender, RoutedEventArgs e)
        {
            // Runs the loop off the UI thread so the window stays responsive during the
            // per-command transfers.
            thDwLDIR = new Thread(DownloadIRProcess);
            thDwLDIR.Start();
        }

        private void DownloadIRProcess()
        {
            int rtn = 0;

            // Sends commands 1 to IrCmdCurrTotalCmd in order; the first nonzero return stops the
            // loop, and later commands are not sent.
            for (int i = 0; i < IrCmdCurrTotalCmd; i++)
            {
                rtn = IR_API_Class.IR_MTCP_DLOneIRDataToModule(socketHandle, (ushort)(i + 1));
                if (rtn != 0)
                {
                    // Shown from the worker thread, so the message box has no owner window.
                    MessageBox.Show("Failed to download IR cmds", "Download Error");
                    return;
                }
                int cmdDone = i + 1;
                // The text box belongs to the UI thread, so the update is queued through the
                // Dispatcher instead of made here.
                this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    // The lambda captures cmdDone, this command's own count, not the loop variable.
                    txtIRCmdQtyCurr.Text = cmdDone.ToString();
                }));

                // Waits 50 ms before the next command.
                Thread.Sleep(50);
            }

            // Reached only when every command returned 0.
            MessageBox.Show("Download " + IrCmdCurrTotalCmd.ToString() + " IR cmds to the IR modules successfully.", "Download OK");
        }

        private void btnEmitIRCmd_Click(object sender, RoutedEventArgs e)
        {
            // The return code is kept in rtn and nothing is shown for a failure.
            int rtn = IR_API_Class.IR_MTCP_EmitIrSignal(socketHandle, (ushort)(cboIRCmdNo.SelectedIndex + 1), IROutputChArr[cboIROutputCh2.SelectedIndex]);
        }

        private void btnGetIRCmdSummary_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] rtnDataArr = new ushort[13];
            string tmpStr = string.Empty;

            // Reads the summary from the module over the socket, unlike
            // btnGetIRCmdSummaryBuff_Click, which reads the library buffer.
            rtn = IR_API_Class.IR_MTCP_GetIRCmdSummary(socketHandle, moduleIndex, rtnDataArr, (ushort)rtnDataArr.Length);
            for (int i = 0; i < rtnDataArr.Length; i++)
            {
                if (i == rtnDataArr.Length - 1) tmpStr += rtnDataArr[i].ToString();
                else tmpStr += rtnDataArr[i].ToString() + "-";

                // Copies all 13 values into IrCmdSummaryArr, so the device dropdown and the worker
                // loops then use the module's counts.
                IrCmdSummaryArr[i] = rtnDataArr[i];
            }

            txtGetIRCmdSummaryRtn.Text = rtn.ToString();
            txtGetIRCmdSummary.Text = tmpStr;

            IrDeviceTotalQty = rtnDataArr[0];
            // This becomes the loop bound for the download and load threads.
            IrCmdCurrTotalCmd = rtnDataArr[1];
        }

        private void btnLDOneIRDataToAPI_Click(object sender, RoutedEventArgs e)
        {
            thLDIR = new Thread(LoadIRProcess);
            thLDIR.Start();
        }

        private void LoadIRProcess()
        {
            int rtn = 0;
            // Loads commands 1 to IrCmdCurrTotalCmd from the module back into the library,
            // stopping at the first nonzero return; progress is shown the same way as in the
            // download loop.
            for (int i = 0; i < IrCmdCurrTotalCmd; i++)
            {
                rtn = IR_API_Class.IR_MTCP_LDOneIRDataToAPI(socketHandle, (ushort)(i + 1));
                if (rtn != 0)
                {
                    MessageBox.Show("Failed to load IR cmds", "load Error");
                    return;
                }

                int cmdDone = i + 1;
                this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    txtIRCmdQtyCurr.Text = cmdDone.ToString();
                }));

                Thread.Sleep(50);
            }
            MessageBox.Show("Load "+ IrCmdCurrTotalCmd.ToString() +" IR cmds back to the IR API library successfully.", "Load back OK");
        }

        private void btnSaveIRCmdToFile_Click(object sender, RoutedEventArgs e)
        {
            // The path is passed as typed; the return code is shown, and any nonzero value also
            // brings up a message.
            int rtn = IR_API_Class.IR_SaveIRCmdsToFile(txtFilePath_Save.Text);
            txtSaveIRCmdToFileRtn.Text = rtn.ToString();
            if (rtn != 0) MessageBox.Show("Save failed.");
        }

        private void btnLoadIRCmdToFile_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_LoadIRCmdsFromFile(txtFilePath_Load.Text);
            txtLoadIRCmdToFileRtn.Text = rtn.ToString();

            if (rtn != 0) MessageBox.Show("Load failed.");
        }

        /// <summary>
        /// Shared by all eleven count boxes. Text that is empty or not a number counts as zero, and
        /// the device total is the last device whose count is above zero, e.g. 1,2,3,0... gives 3
        /// devices and 6 commands, and 1,0,3,0... gives 3 devices.
        /// </summary>
        private void txtIRCmdQtyDevice1_TextChanged(object sender, TextChangedEventArgs e)
        {
            int devQtyTotal = 0;
            int qtyInDevice = 0;
            int devCnt = 0;

            // The null checks cover calls that come in while the window is still loading and later
            // boxes are not yet assigned.
            if (txtIRCmdQtyDevice1 == null || !int.TryParse(txtIRCmdQtyDevice1.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            // A negative count is still added to the total but does not raise devCnt.
            if (qtyInDevice > 0) devCnt = 1;

            if (txtIRCmdQtyDevice2 == null || !int.TryParse(txtIRCmdQtyDevice2.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 2;

            if (txtIRCmdQtyDevice3 == null || !int.TryParse(txtIRCmdQtyDevice3.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 3;

            if (txtIRCmdQtyDevice4 == null || !int.TryParse(txtIRCmdQtyDevice4.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 4;

            if (txtIRCmdQtyDevice5 == null || !int.TryParse(txtIRCmdQtyDevice5.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 5;

            if (txtIRCmdQtyDevice6 == null || !int.TryParse(txtIRCmdQtyDevice6.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 6;

            if (txtIRCmdQtyDevice7 == null || !int.TryParse(txtIRCmdQtyDevice7.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 7;

            if (txtIRCmdQtyDevice8 == null || !int.TryParse(txtIRCmdQtyDevice8.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 8;

            if (txtIRCmdQtyDevice9 == null || !int.TryParse(txtIRCmdQtyDevice9.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 9;

            if (txtIRCmdQtyDevice10 == null || !int.TryParse(txtIRCmdQtyDevice10.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 10;

            if (txtIRCmdQtyDevice11 == null || !int.TryParse(txtIRCmdQtyDevice11.Text, out qtyInDevice)) qtyInDevice = 0;
            devQtyTotal += qtyInDevice;
            if (qtyInDevice > 0) devCnt = 11;

            // These two boxes are what btnSetIRCmdSummaryBuff_Click parses for the first two
            // summary entries.
            txtIRCmdQtyTotal.Text = devQtyTotal.ToString();
            txtDeviceQty.Text = devCnt.ToString();
        }

        private void btnGetMBRecvTOut_Click(object sender, RoutedEventArgs e)
        {
            // Takes no socket handle, unlike the other IR_MTCP_* calls here.
            int timeOut = IR_API_Class.IR_MTCP_GetModbusRecvTimeout();
            txtRecvTout1.Text = timeOut.ToString();
        }

        private void btnSetMBRecvTOut_Click(object sender, RoutedEventArgs e)
        {
            // ushort.Parse throws on empty, non-numeric or negative text, or on a value above
            // 65535.
            IR_API_Class.IR_MTCP_SetModbusRecvTimeout(ushort.Parse(txtRecvTout1.Text));
        }
    }
}
