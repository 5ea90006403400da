/*
 * Drives an IR learning and emitting module over a serial Modbus RTU link through the static
 * IR_API_Class wrapper, with one button handler per library call. The port settings chosen in the
 * window are kept in fields, and later device calls reuse _comPortNo and _mbID, so the port must
 * be opened and the network ID chosen before those calls work. A 13-word command summary (device
 * count, total command count, then up to eleven per-device counts) is mirrored in IrCmdSummaryArr.
 * That copy maps a device choice to its first command number and sets how many commands the
 * download and load loops walk. Learned IR data moves between the module, the library buffer and a
 * file, and the download and load loops run on their own threads and report progress back through
 * the Dispatcher.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Threading;

using IRAPI_Ns;


namespace IrAPI_CSharpWPFDemo
{
    /// <summary>
    /// IRMBRTUDemoWin0.xaml 的互動邏輯
    /// </summary>
    public partial class IRMBRTUDemoWin0 : Window
    {
        /// <summary>
        /// Worker thread that downloads every command from the library buffer to the module; each
        /// click creates a new Thread.
        /// </summary>
        private Thread thDwLDIR = null;
        /// <summary>
        /// Worker thread that loads every command from the module back into the library buffer;
        /// like thDwLDIR, each click creates a new one.
        /// </summary>
        private Thread thLDIR = null;

        public IRMBRTUDemoWin0()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Settings last used for the port and the module. btnOpenCOM_Click refills them from the
        /// combo boxes, and the later device calls pass _comPortNo and _mbID. The defaults match
        /// the combo boxes' initial selections: COM6, 115200, 8 data bits, no parity and ID 1.
        /// </summary>
        private byte _comPortNo = 6;
        private UInt32 _baudRate = 115200;
        private byte _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200;
        private byte _databits = 8;
        private byte _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE;
        private byte _stopbitsIndex = 0;
        /// <summary>
        /// Modbus network ID of the target module; btnMRTUSetBasicSettings_Click replaces it with
        /// the new ID after a successful write.
        /// </summary>
        private byte _mbID = 1;

        /// <summary>
        /// Output channel masks, indexed by cboIROutputCh.SelectedIndex. Entries 0 to 5 set one bit
        /// each for channels 1 to 6, and the last entry, 0x3F, sets all six bits for the
        /// "1+2+3+4+5+6" choice. Selecting "3" (index 2) sends 0x04.
        /// </summary>
        byte[]  IROutputChArr = { 0x01, 0x02, 0x04, 0x08, 0x10, 0x20, 0x3F };

        /// <summary>
        /// Eleven device names, one for each per-device count in the summary; only the first three
        /// are filled at load, so the rest stay null.
        /// </summary>
        private string[] deviceNameArr = new string[11];
        /// <summary>
        /// One name for each command number from 1 to 512, the same range as cboIRCmdNo; only the
        /// first six are filled at load.
        /// </summary>
        private string[] cmdNameArr = new string[512];

        int[]   irCmdQtyInDevice = { 1, 2, 3};
        int     IrDeviceTotalQty = 3;
        /// <summary>
        /// Number of commands the download and load threads walk. It starts at 6 to match the
        /// sample summary written at load, and every summary get or set overwrites it.
        /// </summary>
        int     IrCmdCurrTotalCmd = 6;
        /// <summary>
        /// Local copy of the 13-word summary: [0] device count, [1] total command count, [2] to
        /// [12] command counts for devices 1 to 11. IrDeviceTotalQty and IrCmdCurrTotalCmd mirror
        /// [0] and [1] and are updated together with it.
        /// </summary>
        int[]   IrCmdSummaryArr = new int[13];

        /// <summary>
        /// Fills every combo box, then writes a sample summary and six sample device and command
        /// names into the library buffer, so the get and refresh buttons have data before anything
        /// is learned.
        /// </summary>
        private void IRMBRTUDemoWin0_Loaded(object sender, RoutedEventArgs e)
        {
            this.Height = 600;

            // Setting the Step 1 - Open COM Port
            // Load  COM Port Number to the ComboBox Items.
            cboCOMPort.Items.Clear();
            // Lists COM1 to COM32. The port number passed to the library is SelectedIndex + 1, so
            // index 5 is COM6.
            for (int i = 0; i < 32; i++)
            {
                cboCOMPort.Items.Add("COM" + (i + 1).ToString());
            }
            // Default Select "COM6".
            cboCOMPort.SelectedIndex = 5;

            cboBaudRate.Items.Clear();
            cboBaudRate.Items.Add("9600");
            cboBaudRate.Items.Add("19200");
            cboBaudRate.Items.Add("38400");
            cboBaudRate.Items.Add("57600");
            cboBaudRate.Items.Add("115200");
            // Index 4 is 115200 in both baud lists. btnOpenCOM_Click and
            // btnMRTUSetBasicSettings_Click map these indexes to BAUDRATE_INDEX values in this
            // same order.
            cboBaudRate.SelectedIndex = 4;

            cboBaudRate_GS.Items.Add("9600");
            cboBaudRate_GS.Items.Add("19200");
            cboBaudRate_GS.Items.Add("38400");
            cboBaudRate_GS.Items.Add("57600");
            cboBaudRate_GS.Items.Add("115200");
            cboBaudRate_GS.SelectedIndex = 4;

            cboDataBits.Items.Clear();
            cboDataBits.Items.Add("8");
            cboDataBits.SelectedIndex = 0;

            cboDataBits_GS.Items.Clear();
            cboDataBits_GS.Items.Add("8");
            cboDataBits_GS.SelectedIndex = 0;

            cboParity.Items.Clear();
            cboParity.Items.Add("None");
            cboParity.Items.Add("Odd");
            cboParity.Items.Add("Even");
            cboParity.SelectedIndex = 0;

            cboParity_GS.Items.Clear();
            cboParity_GS.Items.Add("None");
            cboParity_GS.Items.Add("Odd");
            cboParity_GS.Items.Add("Even");
            cboParity_GS.SelectedIndex = 0;

            cboStopBits.Items.Clear();
            cboStopBits.Items.Add("1");
            cboStopBits.Items.Add("2");
            cboStopBits.SelectedIndex = 0;

            cboStopBits_GS.Items.Clear();
            cboStopBits_GS.Items.Add("1");
            cboStopBits_GS.Items.Add("2");
            cboStopBits_GS.SelectedIndex = 0;

            cboMBNetID2.Items.Clear();
            cboMBNetID2_GS.Items.Clear();
            // Lists Modbus network IDs 1 to 247, so ID n sits at index n - 1;
            // btnMRTUGetBasicSettings_Click relies on that offset.
            for (int i = 1; i < 248; i++)
            {
                cboMBNetID2.Items.Add(i.ToString());
                cboMBNetID2_GS.Items.Add(i.ToString());
            }
            cboMBNetID2.SelectedIndex = 0;
            cboMBNetID2_GS.SelectedIndex = 0;

            cboIRCmdNo.Items.Clear();
            cboIRCmdNo2.Items.Clear();
            // Lists command numbers 1 to 512; the handlers send SelectedIndex + 1.
            for (int i = 1; i < 513; i++)
            {
                cboIRCmdNo.Items.Add(i.ToString());
                cboIRCmdNo2.Items.Add(i.ToString());
            }
            cboIRCmdNo.SelectedIndex = 0;
            cboIRCmdNo2.SelectedIndex = 0;

            cboIROutputCh.Items.Clear();
            for (int i = 1; i < 7; i++)
            {
                cboIROutputCh.Items.Add(i.ToString());
            }
            // The combined choice is the seventh entry, index 6, which picks 0x3F from
            // IROutputChArr.
            cboIROutputCh.Items.Add("1+2+3+4+5+6");
            cboIROutputCh.SelectedIndex = 0;
            cboIROutputCh2.Items.Clear();
            // btnEmitIRCmd_Click sends this list's SelectedIndex + 1 as the channel value.
            cboIROutputCh2.Items.Add("1");
            cboIROutputCh2.Items.Add("2");
            cboIROutputCh2.Items.Add("1 + 2");
            cboIROutputCh2.SelectedIndex = 0;

            deviceNameArr[0] = "TV";
            deviceNameArr[1] = "Audio";
            deviceNameArr[2] = "A/C";
            cboDeviceName.Items.Clear();
            // All eleven slots are listed. Concatenating a null name gives an empty string, so the
            // unnamed slots appear as "4_" through "11_".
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
            // All 512 command slots are listed the same way, so entries after the sixth show only
            // their number, such as "7_".
            for (int i = 0; i < cmdNameArr.Length; i++)
            {
                cboIrCmdNameArr.Items.Add((i + 1).ToString() + "_" + cmdNameArr[i]);
            }
            cboIrCmdNameArr.SelectedIndex = 0;

            int retCode = 0;
            UInt16 moduleIndex = 33;          // 33 for IR712A, 1 for IR210.
            UInt16[] dataArr = new UInt16[13];

            // Sample summary: 3 devices and 6 commands, with 1, 2 and 3 commands for devices 1 to
            // 3, and words 5 to 12 left at 0. The same values go into IrCmdSummaryArr so that the
            // device-to-command mapping matches the library buffer.
            IrCmdSummaryArr[0] = dataArr[0] = 3;
            IrCmdSummaryArr[1] = dataArr[1] = 6;
            IrCmdSummaryArr[2] = dataArr[2] = 1;
            IrCmdSummaryArr[3] = dataArr[3] = 2;
            IrCmdSummaryArr[4] = dataArr[4] = 3;
            retCode = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, dataArr, (UInt16)dataArr.Length);

            byte[] dev;
            byte[] cmdName;
            // Command numbers are 1-based and run on from one device to the next, so each device's
            // block starts after the counts of the devices before it. For the second device (i =
            // 1), j = 0 takes cmdNameArr[1], "Vol+", as command number 0 + 1 + 1 = 2. The third
            // device covers commands 4 to 6.
            for (int i = 0; i < dataArr[0]; i++)    // dataArr[0] is the total qty of ir device
            {
                switch (i)
                {
                    case 0:
                        for (int j = 0; j < dataArr[2]; j++)    // dataArr[2] is the number of device0 cmds.
                        {
                            dev = System.Text.Encoding.UTF8.GetBytes(deviceNameArr[i]);
                            cmdName = System.Text.Encoding.UTF8.GetBytes(cmdNameArr[j]);
                            retCode = IR_API_Class.IR_SetIrDevCmdNameInBuffer((UInt16)(j + 1), dev, (UInt16)dev.Length, cmdName, (UInt16)cmdName.Length);
                        }
                        break;
                    case 1:
                        for (int j = 0; j < dataArr[3]; j++)    // dataArr[3] is the number of device1 cmds.
                        {
                            dev = System.Text.Encoding.UTF8.GetBytes(deviceNameArr[i]);
                            cmdName = System.Text.Encoding.UTF8.GetBytes(cmdNameArr[j + dataArr[2]]);
                            retCode = IR_API_Class.IR_SetIrDevCmdNameInBuffer((UInt16)(j + dataArr[2] + 1), dev, (UInt16)dev.Length, cmdName, (UInt16)cmdName.Length);
                        }
                        break;
                    case 2:
                        for (int j = 0; j < dataArr[4]; j++)    // dataArr[4] is the number of device2 cmds.
                        {
                            dev = System.Text.Encoding.UTF8.GetBytes(deviceNameArr[i]);
                            cmdName = System.Text.Encoding.UTF8.GetBytes(cmdNameArr[j + dataArr[2] + dataArr[3]]);
                            retCode = IR_API_Class.IR_SetIrDevCmdNameInBuffer((UInt16)(j + dataArr[2] + dataArr[3] + 1), dev, (UInt16)dev.Length, cmdName, (UInt16)cmdName.Length);
                        }
                        break;
                    default: break;
                }
            }

            // The stored-data indicator starts white. The command-selection handlers turn it red
            // when the library buffer holds data for the selected command.
            Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
        }

        private void btnGetAPIVer_Click(object sender, RoutedEventArgs e)
        {
            UInt32 ver;
            string s;
            string major, minor, build, revision;
            ver = IR_API_Class.IR_GetAPIVersion();
            major = ((ver >> 24) & 0xFF).ToString();
            minor = ((ver >> 16) & 0xFF).ToString();
            build = ((ver >> 8) & 0xFF).ToString();
            revision = (ver & 0xFF).ToString();
            s = major + "." + minor + "." + build + "." + revision;
            txtAPIVer.Text = s;
        }

        /// <summary>
        /// The date word holds the year in the upper 16 bits, the month in bits 8 to 15 and the day
        /// in the low byte. The fields are joined with dashes and are not zero-padded.
        /// </summary>
        private void btnGetAPIDate_Click(object sender, RoutedEventArgs e)
        {
            UInt32 date;
            string s;
            string year, month, day;
            date = IR_API_Class.IR_GetAPIDate();
            year = (date >> 16).ToString();
            month = ((date >> 8) & 0xFF).ToString();
            day = (date & 0xFF).ToString();
            s = year + "-" + month + "-" + day;
            txtAPIDate.Text = s;
        }

        private void btnGetComPortStatus_Click(object sender, RoutedEventArgs e)
        {
            // Only a status of 1 counts as available; any other value shows "Error".
            int status = IR_API_Class.IR_GetComPortStatus((byte)(cboCOMPort.SelectedIndex + 1));

            if (status == 1)
            {
                txtGetComPortStatus.Text = "Available";
            }
            else
            {
                txtGetComPortStatus.Text = "Error";
            }
        }

        /// <summary>
        /// Opens the port with the combo box settings. Each switch falls back to 115200, 8 data
        /// bits, no parity or one stop bit when its combo has no valid selection.
        /// </summary>
        private void btnOpenCOM_Click(object sender, RoutedEventArgs e)
        {
            if (cboCOMPort.SelectedIndex < 0)
            {
                MessageBox.Show("No COM Port");
                return;
            }

            // Port numbers are 1-based: index 0 is COM1.
            _comPortNo = (byte)(cboCOMPort.SelectedIndex + 1);

            switch (cboBaudRate.SelectedIndex)
            {
                case 0: _baudRate = 9600; _baudRateIndex = (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_9600); break;
                case 1: _baudRate = 19200; _baudRateIndex = (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_19200); break;
                case 2: _baudRate = 38400; _baudRateIndex = (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_38400); break;
                case 3: _baudRate = 57600; _baudRateIndex = (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_57600); break;
                case 4: _baudRate = 115200; _baudRateIndex = (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200); break;
                default: _baudRate = 115200; _baudRateIndex = (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200); break;
            }

            switch (cboDataBits.SelectedIndex)
            {
                case 0: _databits = 8; break;
                default: _databits = 8; break;
            }

            switch (cboParity.SelectedIndex)
            {
                case 0: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE; break;
                case 1: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_ODD; break;
                case 2: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_EVEN; break;
                default: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE; break;
            }

            switch (cboStopBits.SelectedIndex)
            {
                case 0: _stopbitsIndex = (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1; break;
                case 1: _stopbitsIndex = (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_2; break;
                default: _stopbitsIndex = (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1; break;
            }

            // Parses the text shown in the combo, so it must show one of the IDs 1 to 247, which
            // all fit in a byte.
            _mbID = byte.Parse(cboMBNetID2.Text);

            // Any return above zero is treated as an error and leaves Open enabled. Otherwise Open
            // is disabled until btnCloseCOM_Click enables it again.
            int retCode = IR_API_Class.IR_OpenCom(_comPortNo, _baudRateIndex, _databits, _parity, _stopbitsIndex);
            txtOpenCOMRtn.Text = retCode.ToString();

            if (retCode > 0)
            {
                MessageBox.Show("Open COM error. Error code = " + retCode.ToString(), "Error");
                btnOpenCOM.IsEnabled = true;
                return;
            }

            btnOpenCOM.IsEnabled = false;
        }

        private void btnCloseCOM_Click(object sender, RoutedEventArgs e)
        {
            // Closes the port last stored in _comPortNo, not the current combo selection, and
            // enables Open again whatever the return code.
            int retCode = IR_API_Class.IR_CloseCom(_comPortNo);
            txtCloseCOMRtn.Text = retCode.ToString();
            btnOpenCOM.IsEnabled = true;
        }

        private void btnChkModuleName_Click(object sender, RoutedEventArgs e)
        {
            UInt16 modName = 0;

            // Refreshes _mbID from the combo first, so the check addresses the ID currently shown.
            _mbID = byte.Parse(cboMBNetID2.Text);

            int retCode = IR_API_Class.IR_ChkModuleName(_comPortNo, _mbID, ref modName);
            txtOpenComChkRtn.Text = retCode.ToString();

            // modName is read whatever retCode is: 1 shows "IR-210", 17 shows "IR-712A", and any
            // other value clears the box.
            if (modName == 1)
            {
                txtModuleIndex.Text = "IR-210";
                return;
            }
            else if (modName == 17)
            {
                txtModuleIndex.Text = "IR-712A";
                return;
            }
            txtModuleIndex.Text = "";
        }

        private void btnGetInterfaces_Click(object sender, RoutedEventArgs e)
        {
            int numNICs = 0;
            string msg;

            // The interface count comes first. Then one IR_GetNICInfo call per index fills the
            // description buffer, its length and a 32-bit address word.
            IR_API_Class.IR_ChkNIC(ref numNICs);
            MessageBox.Show("Number of NICs = " + numNICs.ToString(), "Check NIC");

            byte[] descriptArr = new byte[133];
            int byteLen = 0;
            UInt32 info = 0;
            byte b1, b2, b3, b4;

            for (int i = 0; i < numNICs; i++)
            {
                IR_API_Class.IR_GetNICInfo((byte)i, descriptArr, descriptArr.Length, ref byteLen, ref info);
                // The address word is split high byte first, so its top byte is printed as the
                // first dotted field.
                b1 = (byte)(info >> 24);
                b2 = (byte)(info >> 16);
                b3 = (byte)(info >> 8);
                b4 = (byte)(info);

                // Only the first byteLen bytes of the 133-byte buffer are decoded as ASCII.
                msg = string.Format("NIC IPAddr = 0x" + info.ToString("X") + " := " + b1.ToString() + "." + b2.ToString() + "." + b3.ToString() + "." + b4.ToString() + "\nNIC Description = {0}", System.Text.Encoding.ASCII.GetString(descriptArr, 0, byteLen));
                MessageBox.Show(msg, "Check NIC Result");
            }
        }

        private void btnMRTUGetBasicSettings_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;

            IR_API_Class.BasicSetParams set = new IR_API_Class.BasicSetParams();

            // Reads the module's stored settings into the _GS controls, which are separate from
            // the controls used to open the port.
            retCode = IR_API_Class.IR_GetBasicSetting(_comPortNo, _mbID, ref set);
            txtGetBasicSet.Text = retCode.ToString();

            if (retCode == 0)
            {
                // Each stored value is mapped back to its combo index in the order used when
                // writing; a value with no matching case leaves that combo unchanged.
                switch (set.ucBaudrateIndex)
                {
                    case (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_9600): cboBaudRate_GS.SelectedIndex = 0; break;
                    case (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_19200): cboBaudRate_GS.SelectedIndex = 1; break;
                    case (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_38400): cboBaudRate_GS.SelectedIndex = 2; break;
                    case (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_57600): cboBaudRate_GS.SelectedIndex = 3; break;
                    case (byte)(IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200): cboBaudRate_GS.SelectedIndex = 4; break;
                }
                switch (set.ucData)
                {
                    case 8: cboDataBits_GS.SelectedIndex = 0; break;
                }
                switch (set.ucParity)
                {
                    case (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE: cboParity_GS.SelectedIndex = 0; break;
                    case (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_ODD: cboParity_GS.SelectedIndex = 1; break;
                    case (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_EVEN: cboParity_GS.SelectedIndex = 2; break;
                }
                switch (set.ucStop)
                {
                    case (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1: cboStopBits_GS.SelectedIndex = 0; break;
                    case (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_2: cboStopBits_GS.SelectedIndex = 1; break;
                }

                // The ID list starts at 1, so ID n sits at index n - 1, and an ID of 0 gives -1,
                // which clears the selection.
                cboMBNetID2_GS.SelectedIndex = set.ucNetID - 1;

                txtMBRespDelayTime.Text = (set.usMBRespDlyT).ToString();
                txtGapTime.Text = (set.usGapTime).ToString();

                MessageBox.Show("Get Basic Settings OK", "OK");
            }
            else
            {
                MessageBox.Show("Error in IR_GetBasicSetting()", "Fail");
            }
        }

        /// <summary>
        /// Writes the _GS settings to the module. The request goes to the ID shown in cboMBNetID2,
        /// and the new ID travels inside the settings. After a successful write, later calls use
        /// the new ID, but the open port keeps its old framing, so the user has to close and reopen
        /// it.
        /// </summary>
        private void btnMRTUSetBasicSettings_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;

            IR_API_Class.BasicSetParams set = new IR_API_Class.BasicSetParams();

            // These switches overwrite the same fields btnOpenCOM_Click fills, so those fields
            // hold the _GS choices until the port is opened again.
            switch (cboBaudRate_GS.SelectedIndex)
            {
                case 0: _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_9600; break;
                case 1: _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_19200; break;
                case 2: _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_38400; break;
                case 3: _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_57600; break;
                case 4: _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200; break;
                default: _baudRateIndex = (byte)IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200; break;
            }

            switch (cboDataBits_GS.SelectedIndex)
            {
                case 0: _databits = 8; break;
                default: _databits = 8; break;
            }

            switch (cboParity_GS.SelectedIndex)
            {
                case 0: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE; break;
                case 1: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_ODD; break;
                case 2: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_EVEN; break;
                default: _parity = (byte)IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE; break;
            }

            switch (cboStopBits_GS.SelectedIndex)
            {
                case 0: _stopbitsIndex = (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1; break;
                case 1: _stopbitsIndex = (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_2; break;
                default: _stopbitsIndex = (byte)IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1; break;
            }

            byte newID = byte.Parse(cboMBNetID2_GS.Text);

            set.ucBaudrateIndex = _baudRateIndex;
            set.ucData = _databits;
            set.ucParity = _parity;
            set.ucStop = _stopbitsIndex;
            // ushort.Parse throws on empty, non-numeric or out-of-range text such as 70000, so
            // both time boxes must hold a value from 0 to 65535.
            set.usGapTime = ushort.Parse(txtGapTime.Text);
            set.ucNetID = newID;
            set.usMBRespDlyT = ushort.Parse(txtMBRespDelayTime.Text);

            retCode = IR_API_Class.IR_SetBasicSetting(_comPortNo, (byte)(cboMBNetID2.SelectedIndex + 1), set);
            txtSetBasicSet.Text = retCode.ToString();

            if (retCode == 0)
            {
                // Learning, emit, download and the other device calls now address the module by
                // its new ID.
                _mbID = newID;
                MessageBox.Show("Set OK!\n Please close COM and open COM in new Settings!!!", "OK");
            }
            else
            {
                MessageBox.Show("Set error", "Error");
            }
        }

        /// <summary>
        /// Resets the _GS controls to 115200, no parity, 8 data bits, one stop bit, ID 1, response
        /// delay 3 and gap time 80; nothing is sent until Set is pressed.
        /// </summary>
        private void txtBasicSettingDefault_Click(object sender, RoutedEventArgs e)
        {
            cboBaudRate_GS.SelectedIndex = 4;
            cboParity_GS.SelectedIndex = 0;
            cboDataBits_GS.SelectedIndex = 0;
            cboStopBits_GS.SelectedIndex = 0;
            cboMBNetID2_GS.SelectedIndex = 0;
            txtMBRespDelayTime.Text = "3";
            txtGapTime.Text = "80";
        }

        private void btnResetModule_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            retCode = IR_API_Class.IR_ResetIRModule(_comPortNo);
            // Only return codes 2, 38 and 39 have a message; any other code leaves the previous
            // text in place.
            switch (retCode)
            {
                case 2: txtResetModuleRtn.Text = "Reset communication settings to default temporarily."; break;
                case 38: txtResetModuleRtn.Text = "COM Error."; break;
                case 39: txtResetModuleRtn.Text = "Reset Failed."; break;
            }
        }

        /// <summary>
        /// Reads the summary held in the library buffer, not the one on the module. It copies all
        /// 13 words into IrCmdSummaryArr, updates the two totals and shows the words joined with
        /// dashes, so the sample written at load shows as "3-6-1-2-3-0-0-0-0-0-0-0-0".
        /// </summary>
        private void btnGetIRCmdSummaryBuff_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            UInt16 moduleIndex = 1;
            UInt16[] dataArr = new UInt16[13];
            string str = string.Empty;

            retCode = IR_API_Class.IR_GetIRCmdSummaryBuffer(moduleIndex, dataArr, (UInt16)dataArr.Length);
            for (int i = 0; i < dataArr.Length; i++)
            {
                if (i == (dataArr.Length - 1))
                {
                    str += dataArr[i].ToString();
                }
                else
                {
                    str += dataArr[i].ToString() + "-";
                }
                IrCmdSummaryArr[i] = dataArr[i];
            }

            txtDeviceQty_G.Text = dataArr[0].ToString();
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

            MessageBox.Show(str, "Get dataArr");
        }

        /// <summary>
        /// Builds the summary from the text boxes, which txtIRCmdQtyDevice1_TextChanged keeps
        /// totalled, and writes it to the library buffer. Every box must parse as UInt16, or the
        /// handler throws before anything is written.
        /// </summary>
        private void btnSetIRCmdSummaryBuff_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            UInt16 moduleIndex = 1;
            UInt16[] dataArr = new UInt16[13];
            string str = string.Empty;

            dataArr[0] = UInt16.Parse(txtDeviceQty.Text);
            IrDeviceTotalQty = dataArr[0];
            dataArr[1] = UInt16.Parse(txtIRCmdQtyTotal.Text);
            IrCmdCurrTotalCmd = dataArr[1];
            dataArr[2] = UInt16.Parse(txtIRCmdQtyDevice1.Text);
            dataArr[3] = UInt16.Parse(txtIRCmdQtyDevice2.Text);
            dataArr[4] = UInt16.Parse(txtIRCmdQtyDevice3.Text);
            dataArr[5] = UInt16.Parse(txtIRCmdQtyDevice4.Text);
            dataArr[6] = UInt16.Parse(txtIRCmdQtyDevice5.Text);
            dataArr[7] = UInt16.Parse(txtIRCmdQtyDevice6.Text);
            dataArr[8] = UInt16.Parse(txtIRCmdQtyDevice7.Text);
            dataArr[9] = UInt16.Parse(txtIRCmdQtyDevice8.Text);
            dataArr[10] = UInt16.Parse(txtIRCmdQtyDevice9.Text);
            dataArr[11] = UInt16.Parse(txtIRCmdQtyDevice10.Text);
            dataArr[12] = UInt16.Parse(txtIRCmdQtyDevice11.Text);

            retCode = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, dataArr, (UInt16)dataArr.Length);
            for (int i = 0; i < dataArr.Length; i++)
            {
                // The message lists each word as four-digit hex, so a count of 10 shows as "000A".
                str += dataArr[i].ToString("X4") + " ";
                IrCmdSummaryArr[i] = dataArr[i];
            }

            MessageBox.Show(str, "Set IR Cmd Summary to the library buffer.");
        }

        /// <summary>
        /// Reads the names stored for the command number chosen in cboIRCmdNo2. The returned
        /// lengths limit the decode, so only that many of the 100 bytes are used.
        /// </summary>
        private void btnGetIrDevCmdNameInBuffer_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            byte[] dev = new byte[100];
            byte[] cmdName = new byte[100];
            UInt16 devLen = 0;
            UInt16 cmdNameLen = 0;
            retCode = IR_API_Class.IR_GetIrDevCmdNameInBuffer((UInt16)(cboIRCmdNo2.SelectedIndex + 1), dev, (UInt16)dev.Length, ref devLen, cmdName, (UInt16)cmdName.Length, ref cmdNameLen);
            txtIRDevNameGet.Text = System.Text.Encoding.UTF8.GetString(dev, 0, devLen);
            txtIRCmdNameGet.Text = System.Text.Encoding.UTF8.GetString(cmdName, 0, cmdNameLen);

        }

        /// <summary>
        /// Stores UTF-8 names for the chosen command number. The lengths passed are byte counts, so
        /// a non-ASCII character counts for more than one.
        /// </summary>
        private void btnSetIrDevCmdNameInBuffer_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            byte[] dev = System.Text.Encoding.UTF8.GetBytes(txtIRDevNameSet.Text);
            byte[] cmdName = System.Text.Encoding.UTF8.GetBytes(txtIRCmdNameSet.Text);
            retCode = IR_API_Class.IR_SetIrDevCmdNameInBuffer((UInt16)(cboIRCmdNo2.SelectedIndex + 1), dev, (UInt16)dev.Length, cmdName, (UInt16)cmdName.Length);
        }

        /// <summary>
        /// Moves the command list to the first command of the chosen device by adding up the counts
        /// of the devices before it. With the sample summary 3, 6, 1, 2, 3, choosing the third
        /// device (index 2) gives 1 + 2 = 3, which selects the fourth entry, command 4.
        /// </summary>
        private void cboDeviceName_DropDownClosed(object sender, EventArgs e)
        {
            ComboBox cbo = sender as ComboBox;

            int offSet = 0;
            for(int i=0; i< cbo.SelectedIndex; i++)
            {
                offSet += IrCmdSummaryArr[i + 2];
            }

            cboIrCmdNameArr.SelectedIndex = offSet;
        }

        /// <summary>
        /// Shows whether the library buffer holds learned data for the selected command: a return
        /// of 1 paints Rect1 red, and any other value paints it white.
        /// </summary>
        private void cboIrCmdNameArr_DropDownClosed(object sender, EventArgs e)
        {
            int retCode = 0;
            // Command numbers are 1-based, so index 0 checks command 1.
            retCode = IR_API_Class.IR_ChkIrDataExistInBuffer((UInt16)(cboIrCmdNameArr.SelectedIndex + 1));
            if (retCode == 0x01)
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red);
            }
            else
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
            }
        }

        /// <summary>
        /// Same check on every selection change, including the one made by
        /// cboDeviceName_DropDownClosed. When Items.Clear empties the list during a refresh,
        /// SelectedIndex is -1 and command number 0 is checked.
        /// </summary>
        private void cboIrCmdNameArr_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            int retCode = 0;
            retCode = IR_API_Class.IR_ChkIrDataExistInBuffer((UInt16)(cboIrCmdNameArr.SelectedIndex + 1));
            if (retCode == 0x01)
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red);
            }
            else
            {
                Rect1.Fill = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
            }
        }

        /// <summary>
        /// Rebuilds both name lists from the library buffer: it first refreshes the summary, then
        /// reads each command's names in order.
        /// </summary>
        private void btnRefreshIRDevCmdNameInLibBuf_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            byte[] dev = new byte[100];
            byte[] cmdName = new byte[100];
            UInt16 devLen = 0;
            UInt16 cmdNameLen = 0;
            UInt16 IRCmdNo = 0;

            // The summary handler updates IrCmdSummaryArr, which the loop below needs, and it also
            // shows its own message box.
            btnGetIRCmdSummaryBuff_Click(sender, e);

            cboDeviceName.Items.Clear();
            cboIrCmdNameArr.Items.Clear();

            // IRCmdNo runs across all devices, so command numbers continue from one device to the
            // next. Each device label uses the device name returned by the last read in its inner
            // loop; a device with no commands gets no name.
            for (int j = 0; j < IrCmdSummaryArr[0]; j++)
            {
                devLen = 0;
                for (int i = 0; i < IrCmdSummaryArr[j + 2]; i++)
                {
                    // IRCmdNo is incremented inside the argument, so the first call reads command
                    // 1 and the numbering never restarts for a new device.
                    retCode = IR_API_Class.IR_GetIrDevCmdNameInBuffer(IRCmdNo = (UInt16)(IRCmdNo + 1), dev, (UInt16)dev.Length, ref devLen, cmdName, (UInt16)cmdName.Length, ref cmdNameLen);

                    // Each entry is labelled with its command number and the decoded command name.
                    cboIrCmdNameArr.Items.Add(IRCmdNo.ToString() + "_" + System.Text.Encoding.UTF8.GetString(cmdName, 0, cmdNameLen));
                }
                cboDeviceName.Items.Add((j + 1).ToString() + "_" + System.Text.Encoding.UTF8.GetString(dev, 0, devLen));
            }

            // Selections are restored only when both lists have entries; with zero devices, both
            // lists stay unselected.
            if (cboDeviceName.Items.Count != 0 && cboIrCmdNameArr.Items.Count != 0)
            {
                cboDeviceName.SelectedIndex = 0;
                cboIrCmdNameArr.SelectedIndex = 0;
            }
        }

        private void btnMRtuLrnON_Click(object sender, RoutedEventArgs e)
        {
            // Turns learning mode on with the value 1 for the module at _mbID; the off button
            // sends 0.
            int retCode = IR_API_Class.IR_LrnModeSet(_comPortNo, _mbID, 0x01);
            if (retCode != 0)
            {
                MessageBox.Show("IR-Learn-ON failed", "Error");
            }
        }

        private void btnMRtuLrnOFF_Click(object sender, RoutedEventArgs e)
        {
            int retCode = IR_API_Class.IR_LrnModeSet(_comPortNo, _mbID, 0x00);
            if (retCode != 0)
            {
                MessageBox.Show("IR-Learn-OFF failed", "Error");
            }
        }

        private void btnIsLearnOK_Click(object sender, RoutedEventArgs e)
        {
            UInt16 isLearnOK = 0;

            // Passes the timeout typed in txtRecvTout, which must parse as UInt16. An isLearnOK of
            // 1 is reported as OK, and the message appears even when retCode is nonzero.
            int retCode = IR_API_Class.IR_IsIRLearnOK(_comPortNo, ref isLearnOK, UInt16.Parse(txtRecvTout.Text));
            txtIsLrnOKRtn.Text = retCode.ToString();
            MessageBox.Show("Is IR-Learning OK? => " + ((isLearnOK == 1) ? "OK" : "Not OK"), "Is IR learning OK?");
        }

        private void btnGetIRCmdAfterLrn_Click(object sender, RoutedEventArgs e)
        {
            int idxCmd = cboIrCmdNameArr.SelectedIndex;
            // Calls IR_GetIRCmdAfterLearn for command number SelectedIndex + 1. On success, the
            // indicator is refreshed to show whether that slot now holds data.
            int retCode = IR_API_Class.IR_GetIRCmdAfterLearn(_comPortNo, _mbID, (UInt16)(idxCmd + 1));
            if (retCode == 0)
            {
                cboIrCmdNameArr_DropDownClosed(sender, e);
                MessageBox.Show("Call IR_GetIRCmdAfterLearn() OK.", "OK");
            }
            else
            {
                MessageBox.Show("Error in calling IR_GetIRCmdAfterLearn()", "Error");
            }
        }

        private void btnRunCmd_Click(object sender, RoutedEventArgs e)
        {
            // Sends the selected command number with the channel mask from IROutputChArr, so the
            // "1+2+3+4+5+6" choice targets all six channels in one call.
            int retCode = IR_API_Class.IR_RunCommand(_comPortNo, _mbID, (ushort)(cboIrCmdNameArr.SelectedIndex + 1), IROutputChArr[cboIROutputCh.SelectedIndex]);
            if (retCode != 0)
            {
                MessageBox.Show("Error in calling IR_RunCommand()", "Error");
            }
        }

        private void btnClearOneIRDataInLib_Click(object sender, RoutedEventArgs e)
        {
            UInt16 moduleIndex = 33;  // 33 for IR712A, 1 for IR210.
            int selectedIdx = cboIrCmdNameArr.SelectedIndex;
            // Clears the data for the selected command in the library, then refreshes the
            // indicator, even when the clear fails.
            int retCode = IR_API_Class.IR_ClearOneIRLrnDataInAPI((UInt16)(selectedIdx + 1), moduleIndex);
            if (retCode != 0)
            {
                MessageBox.Show("IR_ClearOneIRLrnDataInAPI() return error code = " + retCode.ToString(), "IR_ClearOneIRLrnDataInAPI Error");
            }

            cboIrCmdNameArr_DropDownClosed(sender, e);
        }

        private void btnSetIRCmdSummary_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            UInt16 moduleIndex = 1;
            MessageBoxResult result = MessageBox.Show("Before pressing this button, press the \"btnSetIRCmdSummaryBuff\" button in advance in group Step 4 to update the IR cmd summary if necessary. \nThis button will write the IR command summary in the library buffer \nto the flash memory of the IR module.\nAre you sure to proceed?\n", "Warning", MessageBoxButton.YesNo, MessageBoxImage.Exclamation);
            // Answering No returns before anything is written.
            if (result == MessageBoxResult.No)
            {
                return;
            }
            // The buffer handler runs first, so the counts in the text boxes reach the library
            // buffer and IrCmdSummaryArr before the summary is written to the module.
            btnSetIRCmdSummaryBuff_Click(sender, e);
            retCode = IR_API_Class.IR_SetIRCmdSummary(_comPortNo, _mbID, moduleIndex);
            txtSetIRCmdSummaryRtn.Text = retCode.ToString();
        }

        private void btnDLOneIRDataToModule_Click(object sender, RoutedEventArgs e)
        {
            // Runs the download on a worker thread so the window stays responsive during the
            // per-command calls.
            thDwLDIR = new Thread(new ThreadStart(DownloadIRProcess));
            thDwLDIR.Start();
        }

        void DownloadIRProcess()
        {
            int retCode = 0;
            // Walks command numbers 1 to IrCmdCurrTotalCmd. The first nonzero return stops the
            // loop, and commands already sent stay downloaded.
            for (int i = 0; i < IrCmdCurrTotalCmd; i++)
            {
                retCode = IR_API_Class.IR_DLOneIRDataToModule(_comPortNo, _mbID, (UInt16)(i + 1));
                if (retCode != 0)
                {
                    MessageBox.Show("Failed to download IR cmds", "Download Error");
                    return;
                }
                // Copying the count into a per-iteration local lets each queued update show its
                // own value, because the lambda would otherwise capture the single shared loop
                // variable. The text box may only be touched on the UI thread, hence BeginInvoke.
                int cmdDone = i + 1;
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    txtIRCmdQtyCurr.Text = cmdDone.ToString();
                }));
                // Waits 50 ms between commands.
                Thread.Sleep(50);
            }
            MessageBox.Show("Download " + IrCmdCurrTotalCmd.ToString() + " IR cmds to the IR modules successfully.", "Download OK");
        }

        private void btnEmitIRCmd_Click(object sender, RoutedEventArgs e)
        {
            // The command number is the selected index + 1, and so is the output channel value:
            // "1", "2" and "1 + 2" send 1, 2 and 3.
            int retCode = IR_API_Class.IR_EmitIrSignal(_comPortNo, _mbID, (UInt16)(cboIRCmdNo.SelectedIndex + 1), (byte)(cboIROutputCh2.SelectedIndex + 1));
        }

        /// <summary>
        /// Reads the summary stored on the module, not the library buffer. On success, it copies
        /// the summary into IrCmdSummaryArr and the totals, so later downloads, loads and device
        /// jumps use it.
        /// </summary>
        private void btnGetIRCmdSummary_Click(object sender, RoutedEventArgs e)
        {
            int retCode = 0;
            UInt16 moduleIndex = 1;
            UInt16[] dataArr = new UInt16[13];
            string str = string.Empty;

            retCode = IR_API_Class.IR_GetIRCmdSummary(_comPortNo, _mbID, moduleIndex, dataArr, (UInt16)dataArr.Length);
            txtGetIRCmdSummaryRtn.Text = retCode.ToString();
            if (retCode == 0)
            {
                for (int i = 0; i < dataArr.Length; i++)
                {
                    if (i == (dataArr.Length - 1))
                    {
                        str += dataArr[i].ToString();
                    }
                    else
                    {
                        str += dataArr[i].ToString() + "-";
                    }
                    IrCmdSummaryArr[i] = dataArr[i];
                }
                txtGetIRCmdSummary.Text = str;
                IrDeviceTotalQty = dataArr[0];
                IrCmdCurrTotalCmd = dataArr[1];
                MessageBox.Show("Get IR Cmd Summary OK!", "Success");
                return;
            }
            MessageBox.Show("Failed to Get IR Cmd Summary!", "Error");
 
        }

        private void btnLDOneIRDataToAPI_Click(object sender, RoutedEventArgs e)
        {
            // Counterpart of the download button: it loads each command from the module into the
            // library buffer on a worker thread.
            thLDIR = new Thread(new ThreadStart(LoadIRProcess));
            thLDIR.Start();
        }

        void LoadIRProcess()
        {
            int retCode = 0;
            // Same pattern as DownloadIRProcess: command numbers 1 to IrCmdCurrTotalCmd, a stop at
            // the first failure, progress through the Dispatcher and 50 ms between commands.
            for(int i=0;i< IrCmdCurrTotalCmd;i++)
            {
            retCode = IR_API_Class.IR_LDOneIRDataToAPI(_comPortNo, _mbID, (UInt16)(i + 1));
            if (retCode != 0)
            {
                MessageBox.Show("Failed to load IR cmds", "load Error");
                    return;
            }

                int cmdDone = i + 1;
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    txtIRCmdQtyCurr.Text = cmdDone.ToString();
                }));
                Thread.Sleep(50);
            }
            MessageBox.Show("Load " + IrCmdCurrTotalCmd.ToString() + " IR cmds back to the IR API library successfully.", "Load back OK");
        }

        private void btnSaveIRCmdToFile_Click(object sender, RoutedEventArgs e)
        {
            // Saves the commands held by the library to the typed path; any nonzero return counts
            // as failure.
            int retCode = IR_API_Class.IR_SaveIRCmdsToFile(txtFilePath_Save.Text);
            txtSaveIRCmdToFileRtn.Text = retCode.ToString();
            if (retCode != 0)
            {
                MessageBox.Show("Save failed.");
            }
        }

        private void btnLoadIRCmdToFile_Click(object sender, RoutedEventArgs e)
        {
            // Loads commands from the typed path into the library; any nonzero return counts as
            // failure.
            int retCode = IR_API_Class.IR_LoadIRCmdsFromFile(txtFilePath_Load.Text);
            txtLoadIRCmdToFileRtn.Text = retCode.ToString();
            if (retCode != 0)
            {
                MessageBox.Show("Load failed.");
            }
        }

        /// <summary>
        /// This is a shared handler for all 11 count boxes. The null checks are needed because
        /// TextChanged fires while InitializeComponent is still creating the later boxes. Text that
        /// is not numeric counts as 0. With 1, 2, 3 and the rest 0, the total is 6 and the device
        /// count is 3. The summary is positional, so the device count is the last box above zero:
        /// 2, 0, 3 gives 3 devices.
        /// </summary>
        private void txtIRCmdQtyDevice1_TextChanged(object sender, TextChangedEventArgs e)
        {
            int totalQty = 0;
            int cmdQty = 0;
            int deviceQty = 0;
            if (null == txtIRCmdQtyDevice1 || !int.TryParse(txtIRCmdQtyDevice1.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 1;
            if (null == txtIRCmdQtyDevice2 || !int.TryParse(txtIRCmdQtyDevice2.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 2;

            if (null == txtIRCmdQtyDevice3 || !int.TryParse(txtIRCmdQtyDevice3.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 3;

            if (null == txtIRCmdQtyDevice4 || !int.TryParse(txtIRCmdQtyDevice4.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 4;

            if (null == txtIRCmdQtyDevice5 || !int.TryParse(txtIRCmdQtyDevice5.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 5;

            if (null == txtIRCmdQtyDevice6 || !int.TryParse(txtIRCmdQtyDevice6.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 6;

            if (null == txtIRCmdQtyDevice7 || !int.TryParse(txtIRCmdQtyDevice7.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 7;

            if (null == txtIRCmdQtyDevice8 || !int.TryParse(txtIRCmdQtyDevice8.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 8;

            if (null == txtIRCmdQtyDevice9 || !int.TryParse(txtIRCmdQtyDevice9.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 9;

            if (null == txtIRCmdQtyDevice10 || !int.TryParse(txtIRCmdQtyDevice10.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 10;

            if (null == txtIRCmdQtyDevice11 || !int.TryParse(txtIRCmdQtyDevice11.Text, out cmdQty))
            {
                cmdQty = 0;
            }
            totalQty += cmdQty;
            if (cmdQty > 0) deviceQty = 11;

            // These two boxes feed dataArr[1] and dataArr[0] in btnSetIRCmdSummaryBuff_Click.
            txtIRCmdQtyTotal.Text = totalQty.ToString();
            txtDeviceQty.Text = deviceQty.ToString();
        }

        private void btnGetMBRecvTOut_Click(object sender, RoutedEventArgs e)
        {
            // Reads the library's Modbus receive timeout into txtRecvTout1; the set button writes
            // that box back.
            int timeout = IR_API_Class.IR_GetModbusRecvTimeout();
            txtRecvTout1.Text = timeout.ToString();
        }

        private void btnSetMBRecvTOut_Click(object sender, RoutedEventArgs e)
        {
            // The text is parsed as an int and then cast to UInt16, which in the default unchecked
            // context wraps values above 65535: 65536 becomes 0 and 70000 becomes 4464.
            IR_API_Class.IR_SetModbusRecvTimeout((UInt16)int.Parse(txtRecvTout1.Text));
        }
    }
}
