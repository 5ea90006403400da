/*
 * Drives an IR module through the IR_API_Class library from a WPF window. The user picks a network
 * adapter and searches for modules, opens a UDP handle, and reads or writes the module's network
 * settings. The window also manages IR command summaries, names and learned data, moving them
 * between the window, the library buffer, files and the module. socketHandle is set by the
 * UDP-open buttons and passed to every IR_MUDP_ call, so a handle has to be opened before those
 * buttons reach a module. Commands are addressed by serial numbers counted from 1 across all
 * devices, which is why combo indices get +1. IrCmdSummaryArr mirrors the 13-word summary that
 * decides how serials are grouped into devices.
 */
namespace IrAPI_CSharpWPFDemo
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Text;
    using System.Threading;
    using IRAPI_Ns;

    /// <summary>
    /// Interaction logic for IRMUDPDemoWin0.xaml
    /// </summary>
    public partial class IRMUDPDemoWin0 : Window
    {
        /// <summary>
        /// Handle returned by IR_MUDP_UDPNew or IR_MUDP_UDPNew1 and passed to every IR_MUDP_ call
        /// below. It stays 0 until one of those buttons is pressed, and closing the socket does not
        /// reset it.
        /// </summary>
        private int socketHandle = 0;
        /// <summary>
        /// Refreshed from the connection net-ID combo when the basic settings are read.
        /// </summary>
        private byte mbNetID = 1;
        /// <summary>
        /// Module address packed from the four connection boxes, most significant byte first, each
        /// time a UDP handle is opened.
        /// </summary>
        private uint serverIP = 0;
        /// <summary>
        /// Count from the last search. btnGetModuleInfo_Click refuses to run while it is 0 and
        /// rejects any result index at or above it.
        /// </summary>
        private byte moduleCnt = 0;
        /// <summary>
        /// Worker threads for the download and load loops, so the window keeps handling input while
        /// the per-command calls run.
        /// </summary>
        private Thread thDwLDIR;
        private Thread thLDIR;

        /// <summary>
        /// Maps the output-channel combo index to the channel value sent to the module: index 0
        /// ("1") gives 1, index 1 ("2") gives 2, and index 2 ("1 + 2") gives 3.
        /// </summary>
        byte[] IROutputChArr = { 1, 2, 3 };
        /// <summary>
        /// Names for up to 11 devices, matching the 11 per-device count slots in the summary. Only
        /// the first three are filled at load; the rest stay null.
        /// </summary>
        string[] deviceNameArr = new string[11];
        /// <summary>
        /// One name per command serial, 512 slots to match the 1..512 command-number combos. Serial
        /// n uses index n - 1.
        /// </summary>
        string[] cmdNameArr = new string[512];
        int IrDeviceTotalQty = 3;     // max. 11
        /// <summary>
        /// Total command count of the summary; it sets how many serials the download and load loops
        /// walk. The initial 6 is the sum of the 1, 2 and 3 commands set up at load.
        /// </summary>
        int IrCmdCurrTotalCmd = 1 + 2 + 3;
        /// <summary>
        /// Copy of the 13-word command summary. Index 0 holds the device count, 1 the total command
        /// count, and 2 to 12 the command counts of devices 1 to 11. The device-jump and refresh
        /// logic read the per-device counts from here.
        /// </summary>
        int[] IrCmdSummaryArr = new int[13];

        public IRMUDPDemoWin0()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Fills every combo box, then seeds the library buffer with a three-device summary and its
        /// device and command names, so the lists have content before anything is read from a
        /// module.
        /// </summary>
        private void IRMUDPUtilWin0_Loaded(object sender, RoutedEventArgs e)
        {
            this.Height = 600;

            // Index 0 means static addressing and 1 means DHCP, the same codes the get and set
            // handlers use for ucAddrType.
            cboAddrType.Items.Clear();
            cboAddrType.Items.Add("Static");
            cboAddrType.Items.Add("DHCP");
            cboAddrType.SelectedIndex = 0;

            // The search-result copy of these choices gets no selection here, so it stays empty
            // until module info is shown.
            cboAddrType_S.Items.Clear();
            cboAddrType_S.Items.Add("Static");
            cboAddrType_S.Items.Add("DHCP");

            cboMBNetID1.Items.Clear();
            cboMBNetID.Items.Clear();
            cboMBNetID_S.Items.Clear();
            // Net IDs 1 to 247 are listed, so net ID n sits at index n - 1; the get, set and info
            // handlers all rely on that offset.
            for (int i = 1; i < 248; i++)
            {
                cboMBNetID1.Items.Add(i.ToString());
                cboMBNetID.Items.Add(i.ToString());
                cboMBNetID_S.Items.Add(i.ToString());
            }
            cboMBNetID1.SelectedIndex = 0;
            cboMBNetID.SelectedIndex = 0; 

            // Index 0 shows hardware mode 0; any other mode a module reports is shown as index 1.
            cboHwMode_S.Items.Clear();
            cboHwMode_S.Items.Add("OP");
            cboHwMode_S.Items.Add("Init/FW");

            // The selected index itself is sent as the write action: 0 for no set, 1 for set and
            // reboot, 2 for set without reboot. Set & Reboot is preselected.
            cboWriteAction.Items.Add("No Set");
            cboWriteAction.Items.Add("Set & Reboot");
            cboWriteAction.Items.Add("Set & No Reboot");
            cboWriteAction.SelectedIndex = 1;

            cboIRCmdNo.Items.Clear();
            cboIRCmdNo2.Items.Clear();
            // Command numbers 1 to 512; index i stands for serial i + 1 in the emit and
            // name-buffer calls.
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
            // Every one of the 11 slots gets an entry. A null name concatenates as an empty
            // string, so unused slots appear as just their number and an underscore, such as "4_".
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
            // All 512 entries are added, so for every command the combo index equals its serial
            // minus one, whether or not it has a name.
            for (int i = 0; i < cmdNameArr.Length; i++)
            {
                cboIrCmdNameArr.Items.Add((i + 1).ToString() + "_" + cmdNameArr[i]);
            }
            cboIrCmdNameArr.SelectedIndex = 0;

            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] summaryArr = new ushort[13];
            // Summary layout: 3 devices and 6 commands in total, then 1, 2 and 3 commands for
            // devices 1, 2 and 3; the remaining eight counts stay 0. The same values go into
            // IrCmdSummaryArr so the window and the library buffer agree.
            IrCmdSummaryArr[0] = summaryArr[0] = 3; IrCmdSummaryArr[1] = summaryArr[1] = 6; IrCmdSummaryArr[2] = summaryArr[2] = 1; IrCmdSummaryArr[3] = summaryArr[3] = 2; IrCmdSummaryArr[4] = summaryArr[4] = 3;
            rtn = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, summaryArr, (ushort)summaryArr.Length);
            byte[] devNameArr = new byte[100];
            byte[] cmdArr = new byte[100];
            // Each device's commands take the serials that follow those of the devices before it,
            // and each command name is read from index serial minus one.
            for (int i = 0; i < summaryArr[0]; i++)
            {
                switch (i)
                {
                    case 0:
                        for (int j = 0; j < summaryArr[2]; j++)
                        {
                            // The device name is encoded again for every command, so each serial
                            // records the name of the device it belongs to.
                            devNameArr = Encoding.UTF8.GetBytes(deviceNameArr[i]);
                            cmdArr = Encoding.UTF8.GetBytes(cmdNameArr[j]);
                            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(j + 1), devNameArr, (ushort)devNameArr.Length, cmdArr, (ushort)cmdArr.Length);
                        }
                        break;
                    case 1:
                        for (int j = 0; j < summaryArr[3]; j++)
                        {
                            devNameArr = Encoding.UTF8.GetBytes(deviceNameArr[i]);
                            // Device 2 starts after device 1's count: with counts 1 and 2, j = 0
                            // and 1 give serials 2 and 3, named Vol+ and Vol-.
                            cmdArr = Encoding.UTF8.GetBytes(cmdNameArr[j + summaryArr[2]]);
                            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(j + summaryArr[2] + 1), devNameArr, (ushort)devNameArr.Length, cmdArr, (ushort)cmdArr.Length);
                        }
                        break;

                    case 2:
                        for (int j = 0; j < summaryArr[4]; j++)
                        {
                            devNameArr = Encoding.UTF8.GetBytes(deviceNameArr[i]);
                            // Device 3 skips both earlier counts: j = 0 gives index 1 + 2 + 0 = 3
                            // and serial 4, the second "Power Toggle".
                            cmdArr = Encoding.UTF8.GetBytes(cmdNameArr[j + summaryArr[2] + summaryArr[3]]);
                            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(j + summaryArr[2] + summaryArr[3] + 1), devNameArr, (ushort)devNameArr.Length, cmdArr, (ushort)cmdArr.Length);
                        }
                        break;
                }
            }

            cboModuleInfoIndex.Items.Clear();
            // Indexes 0 to 9 into the results of the last search; the info handler checks them
            // against moduleCnt.
            for (int i = 0; i < 10; i++)
            {
                cboModuleInfoIndex.Items.Add(i.ToString());
            }
            cboModuleInfoIndex.SelectedIndex = 0;

            // White means the selected command has no IR data in the library buffer; the selection
            // handlers turn it red when data exists.
            Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
        }

        /// <summary>
        /// Shows each adapter the library reports and asks whether it is the one facing the IR
        /// modules. The first Yes copies its address into the NIC boxes used by the search and by
        /// IR_MUDP_UDPNew1. Answering No for every adapter leaves the boxes as they were.
        /// </summary>
        private void btnGetInterfaces_Click(object sender, RoutedEventArgs e)
        {
            int nicCount = 0;
            IR_API_Class.IR_ChkNIC(ref nicCount);
            MessageBox.Show("Number of NICs = " + nicCount.ToString(), "Check NIC");
            // Buffer for the adapter description. DescripLen reports how many of its bytes are
            // filled, and only those are decoded as ASCII.
            byte[] nicDescrip = new byte[133];
            int DescripLen = 0;
            uint IPAddr = 0;
            for (int i = 0; i < nicCount; i++)
            {
                IR_API_Class.IR_GetNICInfo((byte)i, nicDescrip, nicDescrip.Length, ref DescripLen, ref IPAddr);
                byte byte0, byte1, byte2, byte3;
                // The address arrives with its first octet in the high byte, so shifts of 24, 16,
                // 8 and 0 give the dotted form: 0x0A000005 becomes 10.0.0.5.
                byte0 = (byte)(IPAddr >> 24);
                byte1 = (byte)(IPAddr >> 16);
                byte2 = (byte)(IPAddr >> 8);
                byte3 = (byte)(IPAddr >> 0);
                String str = String.Format("NIC IPAddr = 0x" + IPAddr.ToString("X") + " := " + byte0.ToString() + "." +
                                                             byte1.ToString() + "." +
                                                             byte2.ToString() + "." +
                                                             byte3.ToString() + "\n\rNIC Description = {0}\n\r\n\rIs this IP address of NIC for IR module connection?",
                                                             Encoding.ASCII.GetString(nicDescrip, 0, DescripLen));
                MessageBoxResult result = MessageBox.Show(str, "Check IP Address of Network Adapter", MessageBoxButton.YesNo, MessageBoxImage.Information);
                if (result == MessageBoxResult.Yes)
                {
                    txtIPNICByte0.Text = byte0.ToString();
                    txtIPNICByte1.Text = byte1.ToString();
                    txtIPNICByte2.Text = byte2.ToString();
                    txtIPNICByte3.Text = byte3.ToString();
                    break;
                }
            }
        }

        /// <summary>
        /// Packs the NIC boxes into one address and asks the library to search through that
        /// adapter. moduleCnt is reset first and then receives the count found; the final argument,
        /// 500, is passed through unchanged.
        /// </summary>
        private void btnSearchModule_Click(object sender, RoutedEventArgs e)
        {
            moduleCnt = 0;
            uint NIC_IP = 0xC0A80F7C;
            // Each box must parse as a number from 0 to 255; Convert.ToUInt32 throws on empty or
            // non-numeric text.
            NIC_IP = (Convert.ToUInt32(txtIPNICByte0.Text) << 24 | Convert.ToUInt32(txtIPNICByte1.Text) << 16 | Convert.ToUInt32(txtIPNICByte2.Text) << 8 | Convert.ToUInt32(txtIPNICByte3.Text));
            IR_API_Class.IR_EthSearchModules(NIC_IP, ref moduleCnt, 500);
            MessageBox.Show("Number of IR modules = " + moduleCnt.ToString());
        }

        /// <summary>
        /// Reads one search result and fills both the read-only info controls and the connection
        /// address boxes, so the UDP-open buttons then target the module just displayed.
        /// </summary>
        private void btnGetModuleInfo_Click(object sender, RoutedEventArgs e)
        {
            if (moduleCnt == 0)
            {
                MessageBox.Show("No modules found!\nClick the \"Search IR-712-MTCP\" first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // The index is the position in the search results, so it must be below the found count.
            ushort index = Convert.ToUInt16(cboModuleInfoIndex.Text);
            if (index >= moduleCnt)
            {
                MessageBox.Show("Number of IR modules = " + moduleCnt.ToString(), "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            IR_API_Class.SearchRespEth module = new IR_API_Class.SearchRespEth();
            IR_API_Class.IR_EthGetSearchModuleInfo(index, ref module);
            // IR_712_MTCP is the same module index that btnChkModuleName_Click checks and that is
            // passed as moduleIndex to the summary calls.
            txtModuleName_S.Text = module.ucModIndex == (byte)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP ? "IR-712-MTCP" : "???";
            // Address type 0 selects Static, 1 selects DHCP, and any other value clears the
            // selection.
            switch (module.ucAddrType)
            {
                case 0:
                    cboAddrType_S.SelectedIndex = 0;
                    break;
                case 1:
                    cboAddrType_S.SelectedIndex = 1;
                    break;
                default:
                    cboAddrType_S.SelectedIndex = -1;
                    break;
            }
            // Each address is split most significant byte first, the same order the UDP-open and
            // set handlers use when packing.
            txtIPByte0_S.Text = ((byte)(module.ulIPAddr >> 24)).ToString();
            txtIPByte1_S.Text = ((byte)(module.ulIPAddr >> 16)).ToString();
            txtIPByte2_S.Text = ((byte)(module.ulIPAddr >> 8)).ToString();
            txtIPByte3_S.Text = ((byte)(module.ulIPAddr)).ToString();
            // The connection boxes are filled too, so a following UDP open reaches this module
            // without retyping its address.
            txtIPConnByte0.Text = ((byte)(module.ulIPAddr >> 24)).ToString();
            txtIPConnByte1.Text = ((byte)(module.ulIPAddr >> 16)).ToString();
            txtIPConnByte2.Text = ((byte)(module.ulIPAddr >> 8)).ToString();
            txtIPConnByte3.Text = ((byte)(module.ulIPAddr)).ToString();

            txtMaskByte0_S.Text = ((byte)(module.ulMaskAddr >> 24)).ToString();
            txtMaskByte1_S.Text = ((byte)(module.ulMaskAddr >> 16)).ToString();
            txtMaskByte2_S.Text = ((byte)(module.ulMaskAddr >> 8)).ToString();
            txtMaskByte3_S.Text = ((byte)(module.ulMaskAddr)).ToString();

            txtGWByte0_S.Text  = ((byte)(module.ulGWAddr >> 24)).ToString();
            txtGWByte1_S.Text  = ((byte)(module.ulGWAddr >> 16)).ToString();
            txtGWByte2_S.Text  = ((byte)(module.ulGWAddr >> 8)).ToString();
            txtGWByte3_S.Text  = ((byte)(module.ulGWAddr)).ToString();

            // Net IDs are listed from 1, so the index is the ID minus one. The connection net-ID
            // combo follows as well, because the UDP-open calls read it.
            cboMBNetID_S.SelectedIndex = module.ucNetID - 1;
            cboMBNetID1.SelectedIndex = module.ucNetID - 1;

            txtIdleTOut_S.Text = module.ulIdleTOut.ToString();
            // The firmware version uses the low three bytes as three dotted parts, highest first:
            // 0x010203 shows as 1.2.3.
            txtFwVer_S.Text = ((byte)(module.ulFwVer >> 16)).ToString() + "." + ((byte)(module.ulFwVer >> 8)).ToString() + "." + ((byte)(module.ulFwVer)).ToString();
            cboHwMode_S.SelectedIndex = (module.ucHwMode == 0) ? 0 : 1;

            // The MAC address occupies the low 48 bits. Each of its six bytes is shown as two
            // lowercase hex digits, highest byte first.
            txtMACByte0_S.Text = ((byte)(module.dwlMacAddr >> 40)).ToString("x2");
            txtMACByte1_S.Text = ((byte)(module.dwlMacAddr >> 32)).ToString("x2");
            txtMACByte2_S.Text = ((byte)(module.dwlMacAddr >> 24)).ToString("x2");
            txtMACByte3_S.Text = ((byte)(module.dwlMacAddr >> 16)).ToString("x2");
            txtMACByte4_S.Text = ((byte)(module.dwlMacAddr >> 8)).ToString("x2");
            txtMACByte5_S.Text = ((byte)(module.dwlMacAddr)).ToString("x2");
        }

        /// <summary>
        /// Blanks the search-info controls. The net-ID combo returns to index 0 (net ID 1) rather
        /// than to no selection.
        /// </summary>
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

        /// <summary>
        /// Opens a UDP handle to the address in the connection boxes, using the net ID from
        /// cboMBNetID1. The handle is kept in socketHandle for all later module calls and shown as
        /// returned.
        /// </summary>
        private void btnUDPNew_Click(object sender, RoutedEventArgs e)
        {
            serverIP = Convert.ToUInt32(txtIPConnByte0.Text) << 24 | Convert.ToUInt32(txtIPConnByte1.Text) << 16 | Convert.ToUInt32(txtIPConnByte2.Text) << 8 | Convert.ToUInt32(txtIPConnByte3.Text);
            socketHandle = IR_API_Class.IR_MUDP_UDPNew(serverIP, Convert.ToByte(cboMBNetID1.Text));
            MessageBox.Show("UDP Socket handle = " + socketHandle.ToString());
        }

        /// <summary>
        /// Same as btnUDPNew_Click, but also passes the address from the NIC boxes to
        /// IR_MUDP_UDPNew1.
        /// </summary>
        private void btnUDPNew1_Click(object sender, RoutedEventArgs e)
        {
            uint NIC_IP = 0xC0A80F7B;
            NIC_IP = (Convert.ToUInt32(txtIPNICByte0.Text) << 24 | Convert.ToUInt32(txtIPNICByte1.Text) << 16 | Convert.ToUInt32(txtIPNICByte2.Text) << 8 | Convert.ToUInt32(txtIPNICByte3.Text));
            serverIP = Convert.ToUInt32(txtIPConnByte0.Text) << 24 | Convert.ToUInt32(txtIPConnByte1.Text) << 16 | Convert.ToUInt32(txtIPConnByte2.Text) << 8 | Convert.ToUInt32(txtIPConnByte3.Text);
            socketHandle = IR_API_Class.IR_MUDP_UDPNew1(NIC_IP, serverIP, Convert.ToByte(cboMBNetID1.Text));
            MessageBox.Show("UDP Socket handle = " + socketHandle.ToString());
        }
       
        /// <summary>
        /// Closes the handle in socketHandle and shows the library's return code; the field keeps
        /// the old handle value afterwards.
        /// </summary>
        private void btnCloseUDPSocket_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_UDPClose(socketHandle);
            MessageBox.Show("Close UDP Socket handle rtn = " + rtn.ToString());
        }

        /// <summary>
        /// Asks the module behind socketHandle for its model code. The name box is filled only when
        /// the code matches IR_712_MTCP and is otherwise left unchanged.
        /// </summary>
        private void btnChkModuleName_Click(object sender, RoutedEventArgs e)
        {
            UInt16 modName = 0;
            int rtn = IR_API_Class.IR_MUDP_ChkModuleName(socketHandle, ref modName);
            if (modName == (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP)
            {
                txtModuleIndex.Text = "IR-712-MTCP";
            }
        }

        /// <summary>
        /// Reads the module's network settings through socketHandle. The editable setting controls
        /// are filled only when the call returns 0; on failure they keep their previous contents.
        /// </summary>
        private void btnMUDPGetBasicSettings_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            IR_API_Class.BasicSetParamsMTCP getBasicParam = new IR_API_Class.BasicSetParamsMTCP();
            mbNetID = Convert.ToByte(cboMBNetID1.Text);
            rtn = IR_API_Class.IR_MUDP_GetBasicSetting(socketHandle, ref getBasicParam);
            if (rtn == 0)
            {
                switch (getBasicParam.ucAddrType)
                {
                    case 0:
                        cboAddrType.SelectedIndex = 0;
                        break;
                    case 1:
                        cboAddrType.SelectedIndex = 1;
                        break;
                    default:
                        cboAddrType.SelectedIndex = -1;
                        break;
                }
                txtIPByte0.Text = ((byte)(getBasicParam.ulIPAddr >> 24)).ToString();
                txtIPByte1.Text = ((byte)(getBasicParam.ulIPAddr >> 16)).ToString();
                txtIPByte2.Text = ((byte)(getBasicParam.ulIPAddr >> 8)).ToString();
                txtIPByte3.Text = ((byte)(getBasicParam.ulIPAddr)).ToString();

                txtMaskByte0.Text = ((byte)(getBasicParam.ulMaskAddr >> 24)).ToString();
                txtMaskByte1.Text = ((byte)(getBasicParam.ulMaskAddr >> 16)).ToString();
                txtMaskByte2.Text = ((byte)(getBasicParam.ulMaskAddr >> 8)).ToString();
                txtMaskByte3.Text = ((byte)(getBasicParam.ulMaskAddr)).ToString();
                
                txtGWByte0.Text = ((byte)(getBasicParam.ulGWAddr >> 24)).ToString();
                txtGWByte1.Text = ((byte)(getBasicParam.ulGWAddr >> 16)).ToString();
                txtGWByte2.Text = ((byte)(getBasicParam.ulGWAddr >> 8)).ToString();
                txtGWByte3.Text = ((byte)(getBasicParam.ulGWAddr)).ToString();

                // Net ID n maps to index n - 1 of the 1..247 list.
                cboMBNetID.SelectedIndex = getBasicParam.ucNetID - 1;
                txtIdleTOut.Text = getBasicParam.ulIdleTOut.ToString();
                txtGapTime.Text = getBasicParam.usGapTime.ToString();
                
                MessageBox.Show("Get Basic Settings OK", "OK");
            }
            else
            {
                MessageBox.Show("Error in IR_MUDP_GetBasicSetting()", "Fail");
            }
        }

        /// <summary>
        /// Builds a settings record from the editable controls and writes it with the chosen write
        /// action. Any box that is empty or not a number makes Convert throw before anything is
        /// sent.
        /// </summary>
        private void btnMUDPSetBasicSettings_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            UInt32 uLongV = 0;

            if (cboWriteAction.SelectedIndex == -1)
            {
                MessageBox.Show("Please select \"Set Options\" combobox first!", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            IR_API_Class.BasicSetParamsMTCP basicSettingParams = new IR_API_Class.BasicSetParamsMTCP();
            // Combo index 0 or 1 becomes the address-type code directly.
            basicSettingParams.ucAddrType = (byte)cboAddrType.SelectedIndex;

            // Packs the four boxes with box 0 as the high byte, matching the order used when these
            // boxes are filled from a read.
            uLongV = Convert.ToUInt32(txtIPByte3.Text) | Convert.ToUInt32(txtIPByte2.Text) << 8 | Convert.ToUInt32(txtIPByte1.Text) << 16 | Convert.ToUInt32(txtIPByte0.Text) << 24;
            basicSettingParams.ulIPAddr = uLongV;
            uLongV = Convert.ToUInt32(txtMaskByte3.Text) | Convert.ToUInt32(txtMaskByte2.Text) << 8 | Convert.ToUInt32(txtMaskByte1.Text) << 16 | Convert.ToUInt32(txtMaskByte0.Text) << 24;
            basicSettingParams.ulMaskAddr = uLongV;
            uLongV = Convert.ToUInt32(txtGWByte3.Text) | Convert.ToUInt32(txtGWByte2.Text) << 8 | Convert.ToUInt32(txtGWByte1.Text) << 16 | Convert.ToUInt32(txtGWByte0.Text) << 24;
            basicSettingParams.ulGWAddr = uLongV;

            // Inverse of the read mapping: index i becomes net ID i + 1.
            basicSettingParams.ucNetID = (byte)(cboMBNetID.SelectedIndex + 1);
            basicSettingParams.ulIdleTOut = Convert.ToUInt32(txtIdleTOut.Text);
            basicSettingParams.usGapTime = Convert.ToUInt16(txtGapTime.Text);
            rtn = IR_API_Class.IR_MUDP_SetBasicSetting(socketHandle, basicSettingParams, (byte)cboWriteAction.SelectedIndex);
            if (rtn != 0)
            {
                MessageBox.Show("Set error", "Error");
            }
            else
            {
                MessageBox.Show("Set OK", "OK");
                // After Set & Reboot the module comes back with the values just written, so the
                // connection address and net ID are updated to match for the next UDP open. The
                // other actions leave them alone.
                switch (cboWriteAction.SelectedIndex)
                {
                    case 1:
                        {
                            txtIPConnByte0.Text = txtIPByte0.Text;
                            txtIPConnByte1.Text = txtIPByte1.Text;
                            txtIPConnByte2.Text = txtIPByte2.Text;
                            txtIPConnByte3.Text = txtIPByte3.Text;
                            cboMBNetID1.SelectedIndex = cboMBNetID.SelectedIndex;
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Empties the editable settings, selecting Static and net ID 1.
        /// </summary>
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

        /// <summary>
        /// Fills in a fixed set of default values for review before writing; nothing is sent to the
        /// module here.
        /// </summary>
        private void txtBasicSettingDefault_Click(object sender, RoutedEventArgs e)
        {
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

        /// <summary>
        /// Asks the module behind socketHandle to reboot and shows the return code.
        /// </summary>
        private void btnReboot_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_RebootIRModule(socketHandle);
            MessageBox.Show("Reboot Module return = " + rtn.ToString());
        }

        /// <summary>
        /// Reads the 13-word summary from the library buffer, not from the module. It copies the
        /// words into IrCmdSummaryArr and the two totals and shows each one in the get-side boxes.
        /// The message lists the words separated by dashes, such as 3-6-1-2-3-0-0-0-0-0-0-0-0.
        /// </summary>
        private void btnGetIRCmdSummaryBuff_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] summaryArr = new ushort[13];
            string msgStr = string.Empty;

            rtn = IR_API_Class.IR_GetIRCmdSummaryBuffer(moduleIndex, summaryArr, (ushort)summaryArr.Length);
            for (int i = 0; i < summaryArr.Length; i++)
            {
                // The last word is written without a trailing dash.
                if (i == (summaryArr.Length - 1))
                {
                    msgStr += (summaryArr[i]).ToString();
                }
                else
                    msgStr += (summaryArr[i]).ToString() + "-";

                // Keeps the window's copy in step with the buffer word by word.
                IrCmdSummaryArr[i] = summaryArr[i];
            }
            txtDeviceQty_G.Text = summaryArr[0].ToString();
            IrDeviceTotalQty = summaryArr[0];
            txtIRCmdQtyTotal_G.Text = summaryArr[1].ToString();
            IrCmdCurrTotalCmd = summaryArr[1];

            txtIRCmdQtyDevice1_G.Text = summaryArr[2].ToString();
            txtIRCmdQtyDevice2_G.Text = summaryArr[3].ToString();
            txtIRCmdQtyDevice3_G.Text = summaryArr[4].ToString();
            txtIRCmdQtyDevice4_G.Text = summaryArr[5].ToString();
            txtIRCmdQtyDevice5_G.Text = summaryArr[6].ToString();
            txtIRCmdQtyDevice6_G.Text = summaryArr[7].ToString();
            txtIRCmdQtyDevice7_G.Text = summaryArr[8].ToString();
            txtIRCmdQtyDevice8_G.Text = summaryArr[9].ToString();
            txtIRCmdQtyDevice9_G.Text = summaryArr[10].ToString();
            txtIRCmdQtyDevice10_G.Text = summaryArr[11].ToString();
            txtIRCmdQtyDevice11_G.Text = summaryArr[12].ToString();
            MessageBox.Show(msgStr, "Get dataArr");
        }

        /// <summary>
        /// Collects the summary from the set-side boxes into the library buffer and mirrors it into
        /// IrCmdSummaryArr and the totals, so the refresh and device-jump logic see the new layout.
        /// Any box that is empty or not a number makes Convert throw before the buffer is touched.
        /// </summary>
        private void btnSetIRCmdSummaryBuff_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] summaryArr = new ushort[13];
            string msgStr = string.Empty;

            summaryArr[0] = Convert.ToUInt16(txtDeviceQty.Text);
            IrDeviceTotalQty = summaryArr[0];
            summaryArr[1] = Convert.ToUInt16(txtIRCmdQtyTotal.Text);
            IrCmdCurrTotalCmd = summaryArr[1];
            
            summaryArr[2] = Convert.ToUInt16(txtIRCmdQtyDevice1.Text);
            summaryArr[3] = Convert.ToUInt16(txtIRCmdQtyDevice2.Text);
            summaryArr[4] = Convert.ToUInt16(txtIRCmdQtyDevice3.Text);
            summaryArr[5] = Convert.ToUInt16(txtIRCmdQtyDevice4.Text);
            summaryArr[6] = Convert.ToUInt16(txtIRCmdQtyDevice5.Text);
            summaryArr[7] = Convert.ToUInt16(txtIRCmdQtyDevice6.Text);
            summaryArr[8] = Convert.ToUInt16(txtIRCmdQtyDevice7.Text);
            summaryArr[9] = Convert.ToUInt16(txtIRCmdQtyDevice8.Text);
            summaryArr[10] = Convert.ToUInt16(txtIRCmdQtyDevice9.Text);
            summaryArr[11] = Convert.ToUInt16(txtIRCmdQtyDevice10.Text);
            summaryArr[12] = Convert.ToUInt16(txtIRCmdQtyDevice11.Text);

            rtn = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, summaryArr, (ushort)summaryArr.Length);
            for (int i = 0; i < summaryArr.Length; i++)
            {
                // Shown as four-digit hex, so a count of 6 appears as 0006.
                msgStr += (summaryArr[i]).ToString("X4") + " ";
                IrCmdSummaryArr[i] = summaryArr[i];
            }
            MessageBox.Show(msgStr, "Set IR Cmd Summary to the library buffer.");
        }

        /// <summary>
        /// Reads the device and command name stored for serial cboIRCmdNo2 index + 1. The library
        /// reports the byte lengths, and only that many bytes of each 100-byte buffer are decoded
        /// as UTF-8.
        /// </summary>
        private void btnGetIrDevCmdNameInBuffer_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            byte[] devName = new byte[100];
            byte[] cmdName = new byte[100];
            ushort devNameByteLen = 0;
            ushort cmdNameByteLen = 0;

             rtn = IR_API_Class.IR_GetIrDevCmdNameInBuffer((ushort)(cboIRCmdNo2.SelectedIndex + 1), devName, (ushort)devName.Length, ref devNameByteLen, cmdName, (ushort)cmdName.Length, ref cmdNameByteLen);
             txtIRDevNameGet.Text = Encoding.UTF8.GetString(devName, 0, devNameByteLen);
             txtIRCmdNameGet.Text = Encoding.UTF8.GetString(cmdName, 0, cmdNameByteLen);
        }

        /// <summary>
        /// Stores the typed device and command names, UTF-8 encoded, for the serial chosen in
        /// cboIRCmdNo2.
        /// </summary>
        private void btnSetIrDevCmdNameInBuffer_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            byte[] devName = Encoding.UTF8.GetBytes(txtIRDevNameSet.Text);
            byte[] cmdName = Encoding.UTF8.GetBytes(txtIRCmdNameSet.Text);
            rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer((ushort)(cboIRCmdNo2.SelectedIndex + 1), devName, (ushort)devName.Length, cmdName, (ushort)cmdName.Length);
        }

        /// <summary>
        /// Jumps the command list to the first command of the chosen device by summing the counts
        /// of all earlier devices. With counts 1, 2 and 3, choosing the third device (index 2)
        /// gives 1 + 2 = 3, which selects combo index 3, serial 4.
        /// </summary>
        private void cboDeviceName_DropDownClosed(object sender, EventArgs e)
        {
            ComboBox cbo = sender as ComboBox;

            int cmdOffset = 0;
            for (int i = 0; i < (cbo.SelectedIndex); i++)
            {
                // Per-device counts start at summary index 2, hence the offset.
                cmdOffset += IrCmdSummaryArr[i + 2];
            }
            cboIrCmdNameArr.SelectedIndex = cmdOffset;
        }

        /// <summary>
        /// Turns Rect1 red when the library buffer holds IR data for the selected serial and white
        /// otherwise. Other handlers also call it directly after learning and clearing to refresh
        /// the indicator.
        /// </summary>
        private void cboIrCmdNameArr_DropDownClosed(object sender, EventArgs e)
        {
            int rtn = 0;
            rtn = IR_API_Class.IR_ChkIrDataExistInBuffer((ushort)(cboIrCmdNameArr.SelectedIndex + 1));
            if (rtn == 1)
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red);
            }
            else
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
            }
            return;
        }

        /// <summary>
        /// Same check as the drop-down handler, so the indicator also follows selections made from
        /// code, such as the jump in cboDeviceName_DropDownClosed.
        /// </summary>
        private void cboIrCmdNameArr_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int rtn = 0;
            rtn = IR_API_Class.IR_ChkIrDataExistInBuffer((ushort)(cboIrCmdNameArr.SelectedIndex + 1));
            if (rtn == 1)
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red);
            }
            else
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
            }
            return;
        }

        /// <summary>
        /// Rebuilds both name lists from the library buffer. It first runs the get-summary handler,
        /// which refreshes IrCmdSummaryArr, because the loops below read their counts from that
        /// copy.
        /// </summary>
        private void btnRefreshIRDevCmdNameInLibBuf_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            byte[] devName = new byte[100];
            byte[] cmdName = new byte[100];
            ushort devNameByteLen = 0;
            ushort cmdNameByteLen = 0;
            ushort idx = 0;

            btnGetIRCmdSummaryBuff_Click(sender, e);
            cboDeviceName.Items.Clear();
            cboIrCmdNameArr.Items.Clear();
            // The list is rebuilt from the summary: an outer loop over devices and an inner loop
            // over that device's command count, with serials numbered from 1 across all devices.
            // The device name shown is the one returned for that device's last command. A device
            // with a count of 0 never fetches a name, so it is listed without one.
            for (int k = 0; k < IrCmdSummaryArr[0]; k++)
            {
                devNameByteLen = 0;
                for (int i = 0; i < IrCmdSummaryArr[k + 2]; i++)
                {
                    // The serial is incremented before the call, so the first command read is
                    // serial 1. With counts 1, 2 and 3 the serials read are 1, then 2 and 3, then
                    // 4, 5 and 6.
                    rtn = IR_API_Class.IR_GetIrDevCmdNameInBuffer(++idx, devName, (ushort)devName.Length, ref devNameByteLen, cmdName, (ushort)cmdName.Length, ref cmdNameByteLen);
                    cboIrCmdNameArr.Items.Add(idx.ToString() + "_" + Encoding.UTF8.GetString(cmdName, 0, cmdNameByteLen));
                }
                cboDeviceName.Items.Add((k + 1).ToString() + "_" + Encoding.UTF8.GetString(devName, 0, devNameByteLen));
            }

            // Selects the first device and command only when both lists got entries, since a
            // device count of 0 leaves them empty.
            if ((cboDeviceName.Items.Count != 0) && (cboIrCmdNameArr.Items.Count != 0))
            {
                cboIrCmdNameArr.SelectedIndex = cboDeviceName.SelectedIndex = 0;
            }
        }

   
        /// <summary>
        /// Turns learn mode on (1) for the module behind socketHandle; a non-zero return is
        /// reported as a failure.
        /// </summary>
        private void btnMUdpLrnON_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_LrnModeSet(socketHandle, 1);
            if (rtn != 0)
            {
                MessageBox.Show("IR-Learn-ON failed", "Error");
            }
        }

        /// <summary>
        /// Turns learn mode off (0), with the same failure check.
        /// </summary>
        private void btnMUdpLrnOFF_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_LrnModeSet(socketHandle, 0);
            if (rtn != 0)
            {
                MessageBox.Show("IR-Learn-OFF failed", "Error");
            }
        }

        /// <summary>
        /// Asks whether a signal was learned, waiting with the timeout typed in txtRecvTout. The
        /// raw return goes to txtIsLrnOKRtn, and learnOK equal to 1 counts as success.
        /// </summary>
        private void btnIsLearnOK_Click(object sender, RoutedEventArgs e)
        {
            UInt16 learnOK = 0;
            int rtn = IR_API_Class.IR_MUDP_IsIRLearnOK(socketHandle, ref learnOK, Convert.ToInt32(txtRecvTout.Text));
            txtIsLrnOKRtn.Text = rtn.ToString();
            MessageBox.Show("Is IR-Learning OK? => " + ((learnOK == 1) ? "OK" : "Not OK"), "Is IR learning OK?");
        }

        /// <summary>
        /// Fetches the learned signal from the module and stores it under the serial selected in
        /// the command-name list. On success the indicator is refreshed, so it reflects whether the
        /// buffer now holds data for that serial.
        /// </summary>
        private void btnGetIRCmdAfterLrn_Click(object sender, RoutedEventArgs e)
        {
            int irCmdSN = cboIrCmdNameArr.SelectedIndex; 
            int rtn = IR_API_Class.IR_MUDP_GetIRCmdAfterLearn(socketHandle, (UInt16)(irCmdSN + 1));
            if (rtn == 0)
            {
                cboIrCmdNameArr_DropDownClosed(sender, e);
                MessageBox.Show("Call IR_MUDP_GetIRCmdAfterLearn() OK.", "OK");
            }
            else
            {
                MessageBox.Show("Error in calling IR_MUDP_GetIRCmdAfterLearn()", "Error");
            }
        }

        /// <summary>
        /// Runs the selected command's serial on the channel chosen in cboIROutputCh, mapped
        /// through IROutputChArr.
        /// </summary>
        private void btnRunCmd_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_RunCommand(socketHandle, (UInt16)(cboIrCmdNameArr.SelectedIndex + 1), IROutputChArr[cboIROutputCh.SelectedIndex]);
            if (rtn != 0)
            {
                MessageBox.Show("Error in calling IR_MUDP_RunCommand()", "Error");
            }
        }

        /// <summary>
        /// Clears the learned data for the selected serial in the library buffer, then refreshes
        /// the indicator whether or not the call succeeded.
        /// </summary>
        private void btnClearOneIRDataInLib_Click(object sender, RoutedEventArgs e)
        {
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            int idx = cboIrCmdNameArr.SelectedIndex;
            int rtn = IR_API_Class.IR_ClearOneIRLrnDataInAPI((ushort)(idx + 1), moduleIndex);
            if (rtn != 0)
            {
                MessageBox.Show("IR_ClearOneIRLrnDataInAPI() return error code = " + rtn.ToString(), "IR_ClearOneIRLrnDataInAPI Error");
            }
            cboIrCmdNameArr_DropDownClosed(sender, e);
        }

        /// <summary>
        /// Writes the summary to the module's flash after a Yes/No confirmation. The set-side boxes
        /// are pushed into the library buffer first, because this call writes what the buffer
        /// holds. If that step throws on bad input, nothing is written.
        /// </summary>
        private void btnSetIRCmdSummary_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;

            MessageBoxResult result = MessageBox.Show("Before pressing this button, press the \"btnSetIRCmdSummaryBuff\" button in advance in group Step 4 to update the IR cmd summary if necessary. \nThis button will write the IR command summary in the library buffer \nto the flash memory of the IR module.\nAre you sure to proceed?\n", "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning);
            if (result == MessageBoxResult.No) return;

            btnSetIRCmdSummaryBuff_Click(sender,e);
            rtn = IR_API_Class.IR_MUDP_SetIRCmdSummary(socketHandle, moduleIndex);
            txtSetIRCmdSummaryRtn.Text = rtn.ToString();
        }

        /// <summary>
        /// Starts DownloadIRProcess on a new thread so the per-command transfers do not block the
        /// window.
        /// </summary>
        private void btnDLOneIRDataToModule_Click(object sender, RoutedEventArgs e)
        {
            thDwLDIR = new Thread(DownloadIRProcess);
            thDwLDIR.Start();
        }

        /// <summary>
        /// Sends serials 1 through IrCmdCurrTotalCmd from the library to the module one at a time.
        /// It stops at the first non-zero return and shows the count done so far in
        /// txtIRCmdQtyCurr. With a total of 0 the loop does nothing and success is reported.
        /// </summary>
        private void DownloadIRProcess()
        {
            int rtn = 0;
            for (int i = 0; i < IrCmdCurrTotalCmd; i++)
            {
                // Serials start at 1, so loop index i sends serial i + 1.
                rtn = IR_API_Class.IR_MUDP_DLOneIRDataToModule(socketHandle, (ushort)(i + 1));
                if (rtn != 0)
                {
                    MessageBox.Show("Failed to download IR cmds", "Download Error");
                    return;
                }
                // BeginInvoke queues the update without waiting. The lambda captures this
                // command's own count, so it shows the command that has just finished.
                int cmdDone = i + 1;
                Dispatcher.BeginInvoke((Action)(() =>
                {
                    txtIRCmdQtyCurr.Text = cmdDone.ToString();
                }));
                Thread.Sleep(50);
            }
            MessageBox.Show("Download " + IrCmdCurrTotalCmd.ToString() + " IR cmds to the IR modules successfully.", "Download OK");
        }

        /// <summary>
        /// Emits the serial chosen in cboIRCmdNo (index + 1) on the channel from cboIROutputCh2,
        /// mapped through IROutputChArr.
        /// </summary>
        private void btnEmitIRCmd_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_EmitIrSignal(socketHandle, (ushort)(cboIRCmdNo.SelectedIndex + 1), IROutputChArr[cboIROutputCh2.SelectedIndex]);
        }

        /// <summary>
        /// Reads the summary stored in the module, rather than the library buffer, into
        /// IrCmdSummaryArr and the two totals, and shows it dash-separated with the return code.
        /// The per-device boxes are left unchanged. Reading it before a load sets how many serials
        /// LoadIRProcess fetches.
        /// </summary>
        private void btnGetIRCmdSummary_Click(object sender, RoutedEventArgs e)
        {
            int rtn = 0;
            ushort moduleIndex = (ushort)IR_API_Class.IRSearchModuleIndex.IR_712_MTCP;
            ushort[] getArr = new ushort[13];
            string str = string.Empty;

            rtn = IR_API_Class.IR_MUDP_GetIRCmdSummary(socketHandle, moduleIndex, getArr, (ushort)getArr.Length);
            for (int i = 0; i < getArr.Length; i++)
            {
                if (i == (getArr.Length - 1))
                {
                    str += (getArr[i]).ToString();
                }
                else
                    str += (getArr[i]).ToString() + "-";

                IrCmdSummaryArr[i] = getArr[i];
            }

            txtGetIRCmdSummaryRtn.Text = rtn.ToString();
            txtGetIRCmdSummary.Text = str;

            IrDeviceTotalQty = getArr[0];
            IrCmdCurrTotalCmd = getArr[1];
        }

        /// <summary>
        /// Starts LoadIRProcess on a new thread so the window stays responsive.
        /// </summary>
        private void btnLDOneIRDataToAPI_Click(object sender, RoutedEventArgs e)
        {
            thLDIR = new Thread(LoadIRProcess);
            thLDIR.Start();
        }

        /// <summary>
        /// Mirrors DownloadIRProcess in the other direction: fetches serials 1 through
        /// IrCmdCurrTotalCmd from the module into the library, stops at the first non-zero return,
        /// and posts progress the same way.
        /// </summary>
        private void LoadIRProcess()
        {
            int rtn = 0;
            for (int i = 0; i < IrCmdCurrTotalCmd; i++)
            {
                rtn = IR_API_Class.IR_MUDP_LDOneIRDataToAPI(socketHandle, (ushort)(i + 1));
                if (rtn != 0)
                {
                    MessageBox.Show("Failed to load IR cmds", "load Error");
                    return;
                }
                int cmdDone = i + 1;
                Dispatcher.BeginInvoke((Action)(() => 
                {
                    txtIRCmdQtyCurr.Text = cmdDone.ToString();
                }));
                Thread.Sleep(50);
            }
            MessageBox.Show("Load " + IrCmdCurrTotalCmd.ToString() + " IR cmds back to the IR API library successfully.", "Load back OK");
        }

        /// <summary>
        /// Saves the IR commands held by the library to the typed path and shows the return code; a
        /// non-zero return also raises a message.
        /// </summary>
        private void btnSaveIRCmdToFile_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_SaveIRCmdsToFile(txtFilePath_Save.Text);
            txtSaveIRCmdToFileRtn.Text = rtn.ToString();
            if (rtn != 0)
            {
                MessageBox.Show("Save failed.");
            }
        }

        /// <summary>
        /// Loads IR commands from the typed path into the library, showing the return code in the
        /// same way.
        /// </summary>
        private void btnLoadIRCmdToFile_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_LoadIRCmdsFromFile(txtFilePath_Load.Text);
            txtLoadIRCmdToFileRtn.Text = rtn.ToString();
            if (rtn != 0)
            {
                MessageBox.Show("Load failed.");
            }
        }

        /// <summary>
        /// Recomputes the total and the device quantity from the eleven per-device boxes. A box
        /// that is still null counts as 0, as does one whose text is not a whole number. Example
        /// with a gap: counts 2, 0 and 4 give a total of 6 and 3 devices.
        /// </summary>
        private void txtIRCmdQtyDevice1_TextChanged(object sender, TextChangedEventArgs e)
        {
            int valTotal = 0;
            int valDevice = 0;
            int devCnt = 0;
            
            // Each line parses one per-device count, treating unparsable text as 0, and adds it to
            // the total. The summary is positional, so the device quantity is the last device whose
            // count is above zero, and a device with 0 commands between two non-zero ones counts.
            // Example: counts 1, 2, 3 and the rest 0 give a total of 6 and 3 devices.
            if ((txtIRCmdQtyDevice1 == null) || (!Int32.TryParse(txtIRCmdQtyDevice1.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 1;
            if ((txtIRCmdQtyDevice2 == null) || (!Int32.TryParse(txtIRCmdQtyDevice2.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 2;
            if ((txtIRCmdQtyDevice3 == null) || (!Int32.TryParse(txtIRCmdQtyDevice3.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 3;
            if ((txtIRCmdQtyDevice4 == null) || (!Int32.TryParse(txtIRCmdQtyDevice4.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 4;
            if ((txtIRCmdQtyDevice5 == null) || (!Int32.TryParse(txtIRCmdQtyDevice5.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 5;
            if ((txtIRCmdQtyDevice6 == null) || (!Int32.TryParse(txtIRCmdQtyDevice6.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 6;
            if ((txtIRCmdQtyDevice7 == null) || (!Int32.TryParse(txtIRCmdQtyDevice7.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 7;
            if ((txtIRCmdQtyDevice8 == null) || (!Int32.TryParse(txtIRCmdQtyDevice8.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 8;
            if ((txtIRCmdQtyDevice9 == null) || (!Int32.TryParse(txtIRCmdQtyDevice9.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 9;
            if ((txtIRCmdQtyDevice10 == null) || (!Int32.TryParse(txtIRCmdQtyDevice10.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 10;
            if ((txtIRCmdQtyDevice11 == null) || (!Int32.TryParse(txtIRCmdQtyDevice11.Text, out valDevice))) valDevice = 0; valTotal += valDevice; if (valDevice > 0) devCnt = 11;
            txtIRCmdQtyTotal.Text = valTotal.ToString();
            txtDeviceQty.Text = devCnt.ToString();
        }

        /// <summary>
        /// Shows the library's current Modbus receive timeout; the call's return value is the
        /// timeout itself.
        /// </summary>
        private void btnGetMBRecvTOut_Click(object sender, RoutedEventArgs e)
        {
            int rtn = IR_API_Class.IR_MUDP_GetModbusRecvTimeout();
            txtRecvTout1.Text = rtn.ToString();
        }

        /// <summary>
        /// Sets that timeout from txtRecvTout1. The text is parsed as an int and then cast to 16
        /// bits, so it should lie between 0 and 65535.
        /// </summary>
        private void btnSetMBRecvTOut_Click(object sender, RoutedEventArgs e)
        {
            IR_API_Class.IR_MUDP_SetModbusRecvTimeout((UInt16)Convert.ToInt32(txtRecvTout1.Text));
        }
    }
}
