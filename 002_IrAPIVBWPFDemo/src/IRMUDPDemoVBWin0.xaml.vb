' Demo window that drives an IR module over UDP through the static IR_API_Class library, one
' button per step: pick the PC network adapter, search for modules, read a module's network info,
' open a UDP socket, read or write basic settings, keep the IR command summary and names in the
' library buffer, learn, run or emit commands, and move learned data between module, library and
' file. The handlers share state through the fields. socketHandle, set when a socket is opened, is
' passed to every IR_MUDP_ call. moduleCnt gates the info lookup. IrCmdSummaryArr mirrors the
' 13-value command summary that maps device selections to command numbers. IrCmdCurrTotalCmd
' bounds the worker-thread loops that download or load every command. Commands are numbered from
' 1, so each combo box index is turned into a command number by adding 1.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class IRMUDPDemoVBWin0
    ''' <summary>
    ''' Handle returned by IR_MUDP_UDPNew or IR_MUDP_UDPNew1 and passed unchanged to every module
    ''' call, so a socket must be opened before any IR_MUDP_ button works; closing the socket does
    ''' not reset it.
    ''' </summary>
    Dim socketHandle As Integer = 0
    Dim mbNetID As Byte = 1
    Dim serverIP As UInteger = 0
    ''' <summary>
    ''' Number of modules found by the last search; zero makes the module-info button refuse to run.
    ''' </summary>
    Dim moduleCnt As Byte = 0
    ''' <summary>
    ''' Output channel codes indexed by the channel combo boxes: item "1" sends 1, "2" sends 2, and
    ''' "1 + 2" sends 3.
    ''' </summary>
    Dim IROutputChArr() As Byte = {1, 2, 3}
    ''' <summary>
    ''' Eleven device slots (indexes 0 to 10), one for each per-device count in the summary; the
    ''' load handler fills only the first three.
    ''' </summary>
    Dim deviceNameArr() As String = New String(10) {}
    ''' <summary>
    ''' One name slot per command number 1 to 512; slot k holds the name of command k + 1.
    ''' </summary>
    Dim cmdNameArr() As String = New String(511) {}
    Dim irCmdQtyInDevice() As Integer = (New Integer() {1, 2, 3})
    ''' <summary>
    ''' Device count from the last summary read or written; starts at 3 to match the summary the
    ''' load handler writes.
    ''' </summary>
    Dim IrDeviceTotalQty As Integer = 3
    ''' <summary>
    ''' Total command count from the last summary read or written; the download and load workers run
    ''' commands 1 through this value, and it starts at 6 to match the summary written at load.
    ''' </summary>
    Dim IrCmdCurrTotalCmd As Integer = 6
    ''' <summary>
    ''' Local copy of the 13 summary values: index 0 is the device count, 1 the total command count,
    ''' and 2 to 12 the command count of devices 1 to 11.
    ''' </summary>
    Dim IrCmdSummaryArr(12) As Integer
    ''' <summary>
    ''' Worker thread for downloading all commands to the module; a new one is created on each
    ''' click.
    ''' </summary>
    Dim thDwLDIR As Thread
    Dim thLDIR As Thread

    ''' <summary>
    ''' Fills every selector, then seeds the library buffer with a sample summary of three devices
    ''' (TV, Audio, A/C) holding 1, 2 and 3 commands, along with their device and command names, so
    ''' the naming and command lists work before anything is read from a module.
    ''' </summary>
    Private Sub IRMUDPUtilWin0_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Height = 600

        cboAddrType.Items.Clear()
        cboAddrType.Items.Add("Static")
        cboAddrType.Items.Add("DHCP")
        cboAddrType.SelectedIndex = 0

        cboAddrType_S.Items.Clear()
        cboAddrType_S.Items.Add("Static")
        cboAddrType_S.Items.Add("DHCP")

        cboMBNetID1.Items.Clear()
        cboMBNetID.Items.Clear()
        cboMBNetID_S.Items.Clear()
        ' Net IDs 1 to 247 sit at indexes 0 to 246, so elsewhere an ID is turned into an index by
        ' subtracting 1 and back by adding 1.
        For i As Integer = 1 To 247
            cboMBNetID1.Items.Add(i.ToString())
            cboMBNetID.Items.Add(i.ToString())
            cboMBNetID_S.Items.Add(i.ToString())
        Next
        cboMBNetID1.SelectedIndex = 0
        cboMBNetID.SelectedIndex = 0

        cboHwMode_S.Items.Clear()
        cboHwMode_S.Items.Add("OP")
        cboHwMode_S.Items.Add("Init/FW")

        ' The item order matters: the selected index (0, 1 or 2) is passed directly as the write
        ' action to IR_MUDP_SetBasicSetting.
        cboWriteAction.Items.Add("No Set")
        cboWriteAction.Items.Add("Set & Reboot")
        cboWriteAction.Items.Add("Set & No Reboot")
        cboWriteAction.SelectedIndex = 1

        cboIRCmdNo.Items.Clear()
        cboIRCmdNo2.Items.Clear()
        ' Both lists list command numbers 1 to 512; the handlers use SelectedIndex + 1 as the
        ' command number.
        For i As Integer = 1 To 512
            cboIRCmdNo.Items.Add(i.ToString())
            cboIRCmdNo2.Items.Add(i.ToString())
        Next
        cboIRCmdNo.SelectedIndex = 0
        cboIRCmdNo2.SelectedIndex = 0

        cboIROutputCh.Items.Clear()
        cboIROutputCh.Items.Add("1")
        cboIROutputCh.Items.Add("2")
        cboIROutputCh.Items.Add("1 + 2")
        cboIROutputCh.SelectedIndex = 0

        cboIROutputCh2.Items.Clear()
        cboIROutputCh2.Items.Add("1")
        cboIROutputCh2.Items.Add("2")
        cboIROutputCh2.Items.Add("1 + 2")
        cboIROutputCh2.SelectedIndex = 0


        'Add value to deviceNameArr
        deviceNameArr(0) = "TV"
        deviceNameArr(1) = "Audio"
        deviceNameArr(2) = "A/C"

        'Add item to combobox (cboDeviceName) at the beginning
        cboDeviceName.Items.Clear()
        ' Runs over all eleven slots, not just the three named ones, so unnamed slots give items
        ' such as "4_" with nothing after the underscore.
        For i As Integer = 0 To deviceNameArr.Length - 1
            cboDeviceName.Items.Add((i + 1).ToString() + "_" + deviceNameArr(i))
        Next
        cboDeviceName.SelectedIndex = 0

        'Add value to cmdNameArr
        cmdNameArr(0) = "Power Toggle"
        cmdNameArr(1) = "Vol+"
        cmdNameArr(2) = "Vol-"
        cmdNameArr(3) = "Power Toggle"
        cmdNameArr(4) = "Temperature+"
        cmdNameArr(5) = "Wind Direction"


        'Add item to combobox (cboIrCmdNameArr)
        cboIrCmdNameArr.Items.Clear()
        ' Gives 512 items, one per command number, so this list's index + 1 is the command number
        ' used by the run, learn, clear and data-exists calls.
        For i As Integer = 0 To cmdNameArr.Length - 1
            cboIrCmdNameArr.Items.Add((i + 1).ToString() + "_" + cmdNameArr(i))
        Next
        cboIrCmdNameArr.SelectedIndex = 0

        '=== Set items to the IR API library buffer
        'Add IR cmd name to the others of the IR library buffer
        Dim rtn As Integer = 0
        'Set_IRCmd_Summary
        Dim moduleIndex As UShort = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP
        ' The summary is 13 values: device count, total command count, then eleven per-device
        ' counts; the entries left at 0 mark unused devices.
        Dim dataNum As Integer = 13
        Dim dataArr(dataNum - 1) As UShort '1st byte is the qty of device: 1~9, 2nd byte is the qty of total ir cmd: 1~512
                                        '3rd~11th bytes are the qty of cmd in the device: 1~512, not used are set to zero.
        Dim devQty As UShort = 3
        Dim cmdTotalQty As UShort = 6
        'TV
        dataArr(0) = devQty
        ' Total 6 equals the device counts 1 + 2 + 3 set below, and the field copies keep
        ' IrCmdSummaryArr in step with what is written to the library.
        dataArr(1) = cmdTotalQty
        dataArr(2) = 1
        IrCmdSummaryArr(0) = devQty
        IrCmdSummaryArr(1) = cmdTotalQty
        IrCmdSummaryArr(2) = 1

        'Audio
        dataArr(3) = 2
        IrCmdSummaryArr(3) = 2

        'A/C
        dataArr(4) = 3
        IrCmdSummaryArr(4) = 3

        rtn = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, dataArr, dataArr.Length)

        Dim ir_cmdDevName(99) As Byte
        Dim ir_cmdName(99) As Byte

        ' Command numbers continue from device to device, so the j-th command (from 0) of a device
        ' is numbered by the counts of the devices before it plus j + 1: TV gets 1, Audio 2 and 3,
        ' A/C 4 to 6, and the same offset picks the matching entry in cmdNameArr.
        For i As Integer = 0 To (dataArr(0) - 1)
            Select Case i
                Case 0  'TV
                    For j As Integer = 0 To (dataArr(2) - 1)
                        ' Names are passed to the library as UTF-8 bytes together with their byte
                        ' length.
                        ir_cmdDevName = System.Text.Encoding.UTF8.GetBytes(deviceNameArr(i))
                        ir_cmdName = System.Text.Encoding.UTF8.GetBytes(cmdNameArr(j))
                        rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer(j + 1, ir_cmdDevName, ir_cmdDevName.Length, ir_cmdName, ir_cmdName.Length)
                    Next
                Case 1  'Audio
                    For j As Integer = 0 To (dataArr(3) - 1)
                        ir_cmdDevName = System.Text.Encoding.UTF8.GetBytes(deviceNameArr(i))
                        ir_cmdName = System.Text.Encoding.UTF8.GetBytes(cmdNameArr(j + dataArr(2)))
                        rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer(j + dataArr(2) + 1, ir_cmdDevName, ir_cmdDevName.Length, ir_cmdName, ir_cmdName.Length)
                    Next
                Case 2  'A/C
                    For j As Integer = 0 To (dataArr(4) - 1)
                        ir_cmdDevName = System.Text.Encoding.UTF8.GetBytes(deviceNameArr(i))
                        ir_cmdName = System.Text.Encoding.UTF8.GetBytes(cmdNameArr(j + dataArr(2) + dataArr(3)))
                        rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer(j + dataArr(2) + dataArr(3) + 1, ir_cmdDevName, ir_cmdDevName.Length, ir_cmdName, ir_cmdName.Length)
                    Next
            End Select
        Next

        cboModuleInfoIndex.Items.Clear()
        For i As Integer = 0 To 9
            cboModuleInfoIndex.Items.Add(i.ToString())
        Next
        cboModuleInfoIndex.SelectedIndex = 0

        ' White marks a command slot with no IR data in the library; the selection handlers switch
        ' it to red when data exists.
        Rect1.Fill = New SolidColorBrush(Colors.White)
    End Sub

    ''' <summary>
    ''' Lets the user choose which PC network adapter faces the IR modules and copies its IPv4
    ''' address into the four NIC boxes that the search and UDPNew1 buttons read.
    ''' </summary>
    Private Sub btnGetInterfaces_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim nicQty As Integer = 0
        Dim result As MessageBoxResult
        Dim ipNIC As UInteger = 0
        Dim byte0 As Byte = 0
        Dim byte1 As Byte = 0
        Dim byte2 As Byte = 0
        Dim byte3 As Byte = 0
        Dim msg As String = String.Empty

        'Check no. of NICs
        IR_API_Class.IR_ChkNIC(nicQty)
        MessageBox.Show("Number of NICs = " & nicQty.ToString(), "Check NIC")

        'Search the NIC for IR module LAN connection
        Dim nicDescriLen As Byte = 132
        ' VB array bounds are inclusive, so this buffer holds 133 bytes; respLen reports how many
        ' of them the library filled, and only those are decoded.
        Dim nicDescriArr(nicDescriLen) As Byte
        Dim respLen As Int32 = 0
        For i As Integer = 0 To (nicQty - 1)
            IR_API_Class.IR_GetNICInfo(i, nicDescriArr, nicDescriArr.Length, respLen, ipNIC)
            ' The adapter address is packed with the first octet in the high byte; for example
            ' 0x0A000005 splits into 10, 0, 0 and 5.
            byte0 = (ipNIC >> 24) Mod 256
            byte1 = (ipNIC >> 16) Mod 256
            byte2 = (ipNIC >> 8) Mod 256
            byte3 = ipNIC Mod 256
            msg = String.Format("NIC IPAddr = 0x" & ipNIC.ToString("X") & " := " & byte0.ToString() + "." & byte1.ToString() + "." & byte2.ToString() + "." & byte3.ToString() + vbCrLf & _
                                "NIC Description = {0}" & vbCrLf & vbCrLf & _
                                "Is this IP address of NIC for IR module connection?", System.Text.Encoding.ASCII.GetString(nicDescriArr, 0, respLen))
            result = MessageBox.Show(msg, "Check IP Address of Network Adapter", MessageBoxButton.YesNo, MessageBoxImage.Information)

            ' The first adapter confirmed with Yes wins and ends the loop; if every adapter is
            ' refused, the NIC boxes keep their old text.
            If result = MessageBoxResult.Yes Then
                txtIPNICByte0.Text = byte0.ToString()
                txtIPNICByte1.Text = byte1.ToString()
                txtIPNICByte2.Text = byte2.ToString()
                txtIPNICByte3.Text = byte3.ToString()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Packs the four NIC boxes into one address, first octet in the high byte, and asks the
    ''' library to search for modules through that adapter; UInt32.Parse throws if any box is empty
    ''' or not a number.
    ''' </summary>
    Private Sub btnSearchModule_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Reset before the search so a count left over from an earlier search isn't reused.
        moduleCnt = 0
        Dim nicIP As UInteger = &HC0A80F7CUI    '"192.168.15.124"
        nicIP = (((UInt32.Parse(txtIPNICByte0.Text)) << 24) Or
                    ((UInt32.Parse(txtIPNICByte1.Text)) << 16) Or
                    ((UInt32.Parse(txtIPNICByte2.Text)) << 8) Or
                    (UInt32.Parse(txtIPNICByte3.Text)))
        ' Passed to IR_EthSearchModules as its delay value, with the library writing the number of
        ' modules found into moduleCnt.
        Dim delay As UInt32 = 500
        IR_API_Class.IR_EthSearchModules(nicIP, moduleCnt, delay)
        MessageBox.Show("Number of IR modules = " & moduleCnt.ToString())
    End Sub

    ''' <summary>
    ''' Shows the network details of one found module and also copies its IP address and net ID into
    ''' the step-2 connection fields, so a socket can be opened to it directly.
    ''' </summary>
    Private Sub btnGetModuleInfo_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If moduleCnt = 0 Then
            MessageBox.Show("No modules found" & vbCrLf & _
                            "Click the ""Search IR-712-MTCP"" first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Indexes 0 to 9 are offered, and the library reads the entry at that position in the
        ' search results, so the index must be below the number of modules found.
        Dim moduleIndex As UShort = UShort.Parse(cboModuleInfoIndex.Text)
        If moduleIndex >= moduleCnt Then
            MessageBox.Show("Number of IR modules = " & moduleCnt.ToString(), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim data_EthRespSearch As IR_API_Class.SearchRespEth = New IR_API_Class.SearchRespEth
        IR_API_Class.IR_EthGetSearchModuleInfo(moduleIndex, data_EthRespSearch)
        ' IR_712_MTCP (33) is the module code also tested by the name check and passed as the
        ' module index to the summary calls.
        txtModuleName_S.Text = If(data_EthRespSearch.ucModIndex = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP, "IR-712-MTCP", "???")

        ' Address type 0 selects "Static" and 1 selects "DHCP"; any other value clears the
        ' selection.
        Select Case data_EthRespSearch.ucAddrType
            Case 0
                cboAddrType_S.SelectedIndex = 0
            Case 1
                cboAddrType_S.SelectedIndex = 1
            Case Else
                cboAddrType_S.SelectedIndex = -1
        End Select

        'IP Address
        txtIPByte0_S.Text = ((data_EthRespSearch.ulIPAddr >> 24) Mod 256).ToString()
        txtIPByte1_S.Text = ((data_EthRespSearch.ulIPAddr >> 16) Mod 256).ToString()
        txtIPByte2_S.Text = ((data_EthRespSearch.ulIPAddr >> 8) Mod 256).ToString()
        txtIPByte3_S.Text = ((data_EthRespSearch.ulIPAddr) Mod 256).ToString()

        'Set IR Module IP in Step2 
        txtIPConnByte0.Text = ((data_EthRespSearch.ulIPAddr >> 24) Mod 256).ToString()
        txtIPConnByte1.Text = ((data_EthRespSearch.ulIPAddr >> 16) Mod 256).ToString()
        txtIPConnByte2.Text = ((data_EthRespSearch.ulIPAddr >> 8) Mod 256).ToString()
        txtIPConnByte3.Text = ((data_EthRespSearch.ulIPAddr) Mod 256).ToString()

        'Mask
        txtMaskByte0_S.Text = ((data_EthRespSearch.ulMaskAddr >> 24) Mod 256).ToString()
        txtMaskByte1_S.Text = ((data_EthRespSearch.ulMaskAddr >> 16) Mod 256).ToString()
        txtMaskByte2_S.Text = ((data_EthRespSearch.ulMaskAddr >> 8) Mod 256).ToString()
        txtMaskByte3_S.Text = ((data_EthRespSearch.ulMaskAddr) Mod 256).ToString()

        'Gate Way
        txtGWByte0_S.Text = ((data_EthRespSearch.ulGWAddr >> 24) Mod 256).ToString()
        txtGWByte1_S.Text = ((data_EthRespSearch.ulGWAddr >> 16) Mod 256).ToString()
        txtGWByte2_S.Text = ((data_EthRespSearch.ulGWAddr >> 8) Mod 256).ToString()
        txtGWByte3_S.Text = ((data_EthRespSearch.ulGWAddr) Mod 256).ToString()

        ' The module reports the net ID from 1, so ID 1 selects index 0; an ID of 0 gives index
        ' -1, which leaves nothing selected.
        cboMBNetID_S.SelectedIndex = data_EthRespSearch.ucNetID - 1
        cboMBNetID1.SelectedIndex = data_EthRespSearch.ucNetID - 1
        txtIdleTOut_S.Text = data_EthRespSearch.ulIdleTOut.ToString()

        ' The firmware version is three bytes under bit 24, so 0x010203 is shown as "1.2.3".
        txtFwVer_S.Text() = ((data_EthRespSearch.ulFwVer >> 16) Mod 256).ToString() + "." + ((data_EthRespSearch.ulFwVer >> 8) Mod 256).ToString() + "." + ((data_EthRespSearch.ulFwVer) Mod 256).ToString()
        ' Hardware mode 0 shows "OP"; any other value shows "Init/FW".
        cboHwMode_S.SelectedIndex = If(data_EthRespSearch.ucHwMode = 0, 0, 1)
        ' The MAC address is the low 48 bits, shown as six two-digit lowercase hex bytes with the
        ' first byte taken from bits 40 to 47.
        txtMACByte0_S.Text = Convert.ToByte(((data_EthRespSearch.dwlMacAddr >> 40) Mod 256)).ToString("x2")
        txtMACByte1_S.Text = Convert.ToByte(((data_EthRespSearch.dwlMacAddr >> 32) Mod 256)).ToString("x2")
        txtMACByte2_S.Text = Convert.ToByte(((data_EthRespSearch.dwlMacAddr >> 24) Mod 256)).ToString("x2")
        txtMACByte3_S.Text = Convert.ToByte(((data_EthRespSearch.dwlMacAddr >> 16) Mod 256)).ToString("x2")
        txtMACByte4_S.Text = Convert.ToByte(((data_EthRespSearch.dwlMacAddr >> 8) Mod 256)).ToString("x2")
        txtMACByte5_S.Text = Convert.ToByte(((data_EthRespSearch.dwlMacAddr) Mod 256)).ToString("x2")
    End Sub

    Private Sub btnClearInfoCtrls_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        cboAddrType_S.SelectedIndex = -1
        txtModuleName_S.Text = String.Empty
        txtIPByte0_S.Text = String.Empty
        txtIPByte1_S.Text = String.Empty
        txtIPByte2_S.Text = String.Empty
        txtIPByte3_S.Text = String.Empty

        txtMaskByte0_S.Text = String.Empty
        txtMaskByte1_S.Text = String.Empty
        txtMaskByte2_S.Text = String.Empty
        txtMaskByte3_S.Text = String.Empty

        txtGWByte0_S.Text = String.Empty
        txtGWByte1_S.Text = String.Empty
        txtGWByte2_S.Text = String.Empty
        txtGWByte3_S.Text = String.Empty

        ' Net ID goes back to index 0 (ID 1) rather than to no selection.
        cboMBNetID_S.SelectedIndex = 0
        txtIdleTOut_S.Text = String.Empty

        cboHwMode_S.SelectedIndex = -1
        txtMACByte0_S.Text = String.Empty
        txtMACByte1_S.Text = String.Empty
        txtMACByte2_S.Text = String.Empty
        txtMACByte3_S.Text = String.Empty
        txtMACByte4_S.Text = String.Empty
        txtMACByte5_S.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Asks the connected module for its model code; the name box is set only when the code matches
    ''' IR_712_MTCP, and is otherwise left as it was.
    ''' </summary>
    Private Sub btnChkModuleName_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim modName As UShort = 0
        Dim rtn As Integer = IR_API_Class.IR_MUDP_ChkModuleName(socketHandle, modName)
        If modName = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP Then txtModuleIndex.Text = "IR-712-MTCP"
    End Sub

    ''' <summary>
    ''' Opens a UDP socket to the module address in the step-2 boxes with the chosen net ID; the
    ''' returned handle is stored and used by all later module calls.
    ''' </summary>
    Private Sub btnUDPNew_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        serverIP = (UInt32.Parse(txtIPConnByte0.Text) << 24) Or
                   (UInt32.Parse(txtIPConnByte1.Text) << 16) Or
                   (UInt32.Parse(txtIPConnByte2.Text) << 8) Or
                   (UInt32.Parse(txtIPConnByte3.Text))
        socketHandle = IR_API_Class.IR_MUDP_UDPNew(serverIP, Byte.Parse(cboMBNetID1.Text))
        MessageBox.Show("UDP Socket handle = " & socketHandle.ToString())
    End Sub

    ''' <summary>
    ''' Same as btnUDPNew_Click, except the step-1 NIC address is also passed to the library as the
    ''' local address.
    ''' </summary>
    Private Sub btnUDPNew1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim clientIP As UInt32 = 0
        clientIP = (UInt32.Parse(txtIPNICByte0.Text) << 24) Or
                    (UInt32.Parse(txtIPNICByte1.Text) << 16) Or
                    (UInt32.Parse(txtIPNICByte2.Text) << 8) Or
                    (UInt32.Parse(txtIPNICByte3.Text))
        serverIP = (UInt32.Parse(txtIPConnByte0.Text) << 24) Or
                   (UInt32.Parse(txtIPConnByte1.Text) << 16) Or
                   (UInt32.Parse(txtIPConnByte2.Text) << 8) Or
                   (UInt32.Parse(txtIPConnByte3.Text))
        socketHandle = IR_API_Class.IR_MUDP_UDPNew1(clientIP, serverIP, Byte.Parse(cboMBNetID1.Text))
        MessageBox.Show("UDP Socket handle = " & socketHandle.ToString())
    End Sub

    ''' <summary>
    ''' The return code is only displayed, and socketHandle keeps its old value after closing.
    ''' </summary>
    Private Sub btnCloseUDPSocket_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        rtn = IR_API_Class.IR_MUDP_UDPClose(socketHandle)
        MessageBox.Show("Close UDP Socket handle rtn = " & rtn.ToString())
    End Sub

    ''' <summary>
    ''' Reads the module's basic network settings over the open socket and fills the step-3 boxes,
    ''' unpacking each address first octet first.
    ''' </summary>
    Private Sub btnMUDPGetBasicSettings_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0

        Dim settingData As IR_API_Class.BasicSetParamsMTCP = New IR_API_Class.BasicSetParamsMTCP
        mbNetID = Byte.Parse((cboMBNetID1.Text))
        rtn = IR_API_Class.IR_MUDP_GetBasicSetting(socketHandle, settingData)

        ' Any nonzero return ends the handler with an error, leaving the boxes as they were.
        If rtn <> 0 Then
            MessageBox.Show("Error in IR_MUDP_GetBasicSetting()", "Fail")
            Return
        End If

        Select Case settingData.ucAddrType
            Case 0
                cboAddrType.SelectedIndex = 0
            Case 1
                cboAddrType.SelectedIndex = 1
            Case Else
                cboAddrType.SelectedIndex = -1
        End Select

        txtIPByte0.Text = ((settingData.ulIPAddr >> 24) Mod 256).ToString()
        txtIPByte1.Text = ((settingData.ulIPAddr >> 16) Mod 256).ToString()
        txtIPByte2.Text = ((settingData.ulIPAddr >> 8) Mod 256).ToString()
        txtIPByte3.Text = (settingData.ulIPAddr Mod 256).ToString()

        txtMaskByte0.Text = ((settingData.ulMaskAddr >> 24) Mod 256).ToString()
        txtMaskByte1.Text = ((settingData.ulMaskAddr >> 16) Mod 256).ToString()
        txtMaskByte2.Text = ((settingData.ulMaskAddr >> 8) Mod 256).ToString()
        txtMaskByte3.Text = (settingData.ulMaskAddr Mod 256).ToString()

        txtGWByte0.Text = ((settingData.ulGWAddr >> 24) Mod 256).ToString()
        txtGWByte1.Text = ((settingData.ulGWAddr >> 16) Mod 256).ToString()
        txtGWByte2.Text = ((settingData.ulGWAddr >> 8) Mod 256).ToString()
        txtGWByte3.Text = (settingData.ulGWAddr Mod 256).ToString()

        cboMBNetID.SelectedIndex = (settingData.ucNetID - 1)
        txtIdleTOut.Text = settingData.ulIdleTOut.ToString()
        txtGapTime.Text = settingData.usGapTime.ToString()

        MessageBox.Show("Get Basic Settings OK", "OK")
    End Sub

    ''' <summary>
    ''' Packs the step-3 boxes into the settings record and writes it to the module, using the
    ''' selected write action; every box must parse, or the parse throws before anything is sent.
    ''' </summary>
    Private Sub btnMUDPSetBasicSettings_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim addr As UInteger = 0

        If cboWriteAction.SelectedIndex = -1 Then
            MessageBox.Show("Please select ""Set Options"" combobox first!", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If

        Dim settingData As IR_API_Class.BasicSetParamsMTCP = New IR_API_Class.BasicSetParamsMTCP

        'Addr Type
        settingData.ucAddrType = cboAddrType.SelectedIndex

        'Set IP Address
        addr = ((UInt32.Parse(txtIPByte0.Text)) << 24) Or
            ((UInt32.Parse(txtIPByte1.Text)) << 16) Or
            ((UInt32.Parse(txtIPByte2.Text)) << 8) Or
            (UInt32.Parse(txtIPByte3.Text))
        settingData.ulIPAddr = addr

        'Set SubMask
        addr = ((UInt32.Parse(txtMaskByte0.Text) << 24) Or
            ((UInt32.Parse(txtMaskByte1.Text)) << 16) Or
            (UInt32.Parse(txtMaskByte2.Text) << 8) Or
            (UInt32.Parse(txtMaskByte3.Text)))
        settingData.ulMaskAddr = addr

        'Set Gateway
        addr = ((UInt32.Parse(txtGWByte0.Text)) << 24) Or
            ((UInt32.Parse(txtGWByte1.Text)) << 16) Or
            ((UInt32.Parse(txtGWByte2.Text)) << 8) Or
            (UInt32.Parse(txtGWByte3.Text))
        settingData.ulGWAddr = addr

        ' Index + 1 turns the selection back into a net ID from 1 to 247.
        settingData.ucNetID = cboMBNetID.SelectedIndex + 1
        settingData.ulIdleTOut = UInt32.Parse(txtIdleTOut.Text)
        settingData.usGapTime = UInt16.Parse(txtGapTime.Text)

        'DownLoad setting
        rtn = IR_API_Class.IR_MUDP_SetBasicSetting(socketHandle, settingData, cboWriteAction.SelectedIndex)
        If (rtn <> 0) Then
            MessageBox.Show("Set error", "Error")
        Else
            MessageBox.Show("Set OK", "OK")
            ' Only after "Set & Reboot" are the new IP and net ID copied into the connection
            ' fields, so a socket opened afterwards targets the module's new address.
            Select Case cboWriteAction.SelectedIndex
                Case 0, 2
                    'nop
                Case 1
                    'IP Address
                    txtIPConnByte0.Text() = txtIPByte0.Text()
                    txtIPConnByte1.Text() = txtIPByte1.Text()
                    txtIPConnByte2.Text() = txtIPByte2.Text()
                    txtIPConnByte3.Text() = txtIPByte3.Text()
                    'NetID
                    cboMBNetID1.SelectedIndex = cboMBNetID.SelectedIndex
            End Select
        End If
    End Sub

    Private Sub btnClearSetting_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        cboAddrType.SelectedIndex = 0

        txtIPByte0.Text = String.Empty
        txtIPByte1.Text = String.Empty
        txtIPByte2.Text = String.Empty
        txtIPByte3.Text = String.Empty

        txtMaskByte0.Text = String.Empty
        txtMaskByte1.Text = String.Empty
        txtMaskByte2.Text = String.Empty
        txtMaskByte3.Text = String.Empty

        txtGWByte0.Text = String.Empty
        txtGWByte1.Text = String.Empty
        txtGWByte2.Text = String.Empty
        txtGWByte3.Text = String.Empty

        cboMBNetID.SelectedIndex = 0
        txtIdleTOut.Text = String.Empty
        txtGapTime.Text = String.Empty
    End Sub

    Private Sub btnReboot_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        rtn = IR_API_Class.IR_MUDP_RebootIRModule(socketHandle)
        MessageBox.Show("Reboot Module return = " & rtn.ToString())
    End Sub

    ''' <summary>
    ''' Fills the step-3 boxes with fixed default values; nothing is sent to the module until the
    ''' set button is pressed.
    ''' </summary>
    Private Sub txtBasicSettingDefault_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'Addr Type
        cboAddrType.SelectedIndex = 0

        'Set IP Address
        txtIPByte0.Text = "192"
        txtIPByte1.Text = "168"
        txtIPByte2.Text = "255"
        txtIPByte3.Text = "1"

        'Set SubMask
        txtMaskByte0.Text = "255"
        txtMaskByte1.Text = "255"
        txtMaskByte2.Text = "0"
        txtMaskByte3.Text = "0"

        'Set Gateway
        txtGWByte0.Text = "192"
        txtGWByte1.Text = "168"
        txtGWByte2.Text = "0"
        txtGWByte3.Text = "254"

        cboMBNetID.SelectedIndex = 0
        txtIdleTOut.Text = "0"
        txtGapTime.Text = "80"
    End Sub

    ''' <summary>
    ''' Reads the summary from the library buffer, not from the module, shows it joined by dashes
    ''' (for the seeded data "3-6-1-2-3-0-0-0-0-0-0-0-0"), and refreshes IrCmdSummaryArr and the two
    ''' totals that the other handlers rely on.
    ''' </summary>
    Private Sub btnGetIRCmdSummaryBuff_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim moduleIndex As UShort = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP
        Dim dataNum As Integer = 13
        Dim dataArr(dataNum - 1) As UShort '1st byte is the qty of device: 1~9, 2nd byte is the qty of total ir cmd: 1~512
                                        '3rd~11th bytes are the qty of cmd in the device: 1~512, not used are set to zero.
        Dim strMsg As String = String.Empty
        rtn = IR_API_Class.IR_GetIRCmdSummaryBuffer(moduleIndex, dataArr, dataArr.Length)

        For i As Integer = 0 To (dataArr.Length - 1)
            If (i = dataArr.Length - 1) Then
                strMsg = strMsg & dataArr(i).ToString()
            Else
                strMsg = strMsg & dataArr(i).ToString() + "-"
            End If
            IrCmdSummaryArr(i) = dataArr(i)
        Next

        txtDeviceQty_G.Text = dataArr(0).ToString()
        IrDeviceTotalQty = dataArr(0)
        txtIRCmdQtyTotal_G.Text = dataArr(1).ToString()
        IrCmdCurrTotalCmd = dataArr(1)
        txtIRCmdQtyDevice1_G.Text = dataArr(2).ToString()
        txtIRCmdQtyDevice2_G.Text = dataArr(3).ToString()
        txtIRCmdQtyDevice3_G.Text = dataArr(4).ToString()
        txtIRCmdQtyDevice4_G.Text = dataArr(5).ToString()
        txtIRCmdQtyDevice5_G.Text = dataArr(6).ToString()
        txtIRCmdQtyDevice6_G.Text = dataArr(7).ToString()
        txtIRCmdQtyDevice7_G.Text = dataArr(8).ToString()
        txtIRCmdQtyDevice8_G.Text = dataArr(9).ToString()
        txtIRCmdQtyDevice9_G.Text = dataArr(10).ToString()
        txtIRCmdQtyDevice10_G.Text = dataArr(11).ToString()
        txtIRCmdQtyDevice11_G.Text = dataArr(12).ToString()

        MessageBox.Show(strMsg, "Get dataArr")
    End Sub

    ''' <summary>
    ''' Builds a summary from the step-4 boxes and writes it into the library buffer; the device and
    ''' total boxes are normally kept up to date by the count-box handler. All thirteen boxes must
    ''' hold numbers, or the parse throws before the buffer is written.
    ''' </summary>
    Private Sub btnSetIRCmdSummaryBuff_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim moduleIndex As UShort = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP
        Dim dataNum As Integer = 13
        Dim dataArr(dataNum - 1) As UShort '1st byte is the qty of device: 1~9, 2nd byte is the qty of total ir cmd: 1~512
                                        '3rd~11th bytes are the qty of cmd in the device: 1~512, not used are set to zero.
        Dim strMsg As String = String.Empty

        dataArr(0) = UShort.Parse(txtDeviceQty.Text)
        IrDeviceTotalQty = dataArr(0)
        dataArr(1) = UShort.Parse(txtIRCmdQtyTotal.Text)
        IrCmdCurrTotalCmd = dataArr(1)
        dataArr(2) = UShort.Parse(txtIRCmdQtyDevice1.Text)
        dataArr(3) = UShort.Parse(txtIRCmdQtyDevice2.Text)
        dataArr(4) = UShort.Parse(txtIRCmdQtyDevice3.Text)
        dataArr(5) = UShort.Parse(txtIRCmdQtyDevice4.Text)
        dataArr(6) = UShort.Parse(txtIRCmdQtyDevice5.Text)
        dataArr(7) = UShort.Parse(txtIRCmdQtyDevice6.Text)
        dataArr(8) = UShort.Parse(txtIRCmdQtyDevice7.Text)
        dataArr(9) = UShort.Parse(txtIRCmdQtyDevice8.Text)
        dataArr(10) = UShort.Parse(txtIRCmdQtyDevice9.Text)
        dataArr(11) = UShort.Parse(txtIRCmdQtyDevice10.Text)
        dataArr(12) = UShort.Parse(txtIRCmdQtyDevice11.Text)

        rtn = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, dataArr, dataArr.Length)

        For i As Integer = 0 To (dataArr.Length - 1)
            ' Each value is shown as four hex digits, so a total of 6 appears as "0006".
            strMsg = strMsg & dataArr(i).ToString("X4") + " "
            IrCmdSummaryArr(i) = dataArr(i)
        Next

        MessageBox.Show(strMsg, "Set IR Cmd Summary to the library buffer.")
    End Sub

    ''' <summary>
    ''' Reads the device and command names stored for the selected command number; the library
    ''' reports how many bytes it filled, and only that many are decoded.
    ''' </summary>
    Private Sub btnGetIrDevCmdNameInBuffer_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim devName(99) As Byte
        Dim cmdName(99) As Byte
        Dim devNameLen As UShort = 0
        Dim cmdNameLen As UShort = 0

        rtn = IR_API_Class.IR_GetIrDevCmdNameInBuffer(cboIRCmdNo2.SelectedIndex() + 1, devName, devName.Length, devNameLen, cmdName, cmdName.Length, cmdNameLen)
        txtIRDevNameGet.Text = System.Text.Encoding.UTF8.GetString(devName, 0, devNameLen)
        txtIRCmdNameGet.Text = System.Text.Encoding.UTF8.GetString(cmdName, 0, cmdNameLen)
    End Sub

    ''' <summary>
    ''' Stores the typed device and command names as UTF-8 for the selected command number in the
    ''' library buffer; the return code is not checked.
    ''' </summary>
    Private Sub btnSetIrDevCmdNameInBuffer_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim devName() As Byte = System.Text.Encoding.UTF8.GetBytes(txtIRDevNameSet.Text)
        Dim cmdName() As Byte = System.Text.Encoding.UTF8.GetBytes(txtIRCmdNameSet.Text)
        rtn = IR_API_Class.IR_SetIrDevCmdNameInBuffer(cboIRCmdNo2.SelectedIndex() + 1, devName, devName.Length, cmdName, cmdName.Length)
    End Sub

    ''' <summary>
    ''' Rebuilds both name lists from the library buffer: reads the summary first (which also shows
    ''' its message box), then asks for the names of every command in order.
    ''' </summary>
    Private Sub btnRefreshIRDevCmdNameInLibBuf_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim devName(99) As Byte
        Dim cmdName(99) As Byte
        Dim devNameLen As UShort = 0
        Dim cmdNameLen As UShort = 0
        Dim IrCmdNo As UShort = 0

        'Get total no. of device and total qty. of ir cmd.
        btnGetIRCmdSummaryBuff_Click(sender, e)

        'Init the combobox items
        cboDeviceName.Items.Clear()
        cboIrCmdNameArr.Items.Clear()

        'Add device name and cmd name to cbo items
        For i As Integer = 0 To (IrCmdSummaryArr(0) - 1)
            devNameLen = 0
            For j As Integer = 0 To (IrCmdSummaryArr(i + 2) - 1)
                IrCmdNo += 1
                rtn = IR_API_Class.IR_GetIrDevCmdNameInBuffer(IrCmdNo, devName, devName.Length, devNameLen, cmdName, cmdName.Length, cmdNameLen)
                cboIrCmdNameArr.Items.Add(IrCmdNo.ToString() + "_" + System.Text.Encoding.UTF8.GetString(cmdName, 0, cmdNameLen))
            Next
            cboDeviceName.Items.Add((i + 1).ToString() + "_" + System.Text.Encoding.UTF8.GetString(devName, 0, devNameLen))
        Next

        ' Clearing the lists leaves nothing selected, so the first items are selected again only
        ' when both lists have entries.
        If cboDeviceName.Items.Count <> 0 And cboIrCmdNameArr.Items.Count <> 0 Then
            cboDeviceName.SelectedIndex = 0
            cboIrCmdNameArr.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Switches the module into learning mode (1); the OFF button sends 0.
    ''' </summary>
    Private Sub btnMUdpLrnON_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        rtn = IR_API_Class.IR_MUDP_LrnModeSet(socketHandle, 1)
        If (rtn <> 0) Then MessageBox.Show("IR-Learn-ON failed", "Error")
    End Sub

    Private Sub btnMUdpLrnOFF_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        rtn = IR_API_Class.IR_MUDP_LrnModeSet(socketHandle, 0)
        If (rtn <> 0) Then MessageBox.Show("IR-Learn-OFF failed", "Error")
    End Sub

    ''' <summary>
    ''' Waits up to the timeout in txtRecvTout for the module to report a result; learnOK = 1 means
    ''' a signal was learned, and the raw return code is shown separately.
    ''' </summary>
    Private Sub btnIsLearnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim learnOK As UShort = 0

        rtn = IR_API_Class.IR_MUDP_IsIRLearnOK(socketHandle, learnOK, Int32.Parse(txtRecvTout.Text))
        txtIsLrnOKRtn.Text = rtn.ToString()
        MessageBox.Show("Is IR-Learning OK? => " & If((learnOK = 1), "OK", "Not OK"), "Is IR learning OK?")
    End Sub

    ''' <summary>
    ''' Fetches the signal the module just learned into the library slot of the selected command,
    ''' then refreshes the red/white indicator so it shows the slot now holds data.
    ''' </summary>
    Private Sub btnGetIRCmdAfterLrn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim IrCmdIndex As Integer = cboIrCmdNameArr.SelectedIndex()

        rtn = IR_API_Class.IR_MUDP_GetIRCmdAfterLearn(socketHandle, IrCmdIndex + 1)
        If rtn = 0 Then
            cboIrCmdNameArr_DropDownClosed(sender, e)
            MessageBox.Show("Call IR_MUDP_GetIRCmdAfterLearn() OK.", "OK")
        Else
            MessageBox.Show("Error in calling IR_MUDP_GetIRCmdAfterLearn()", "Error")
        End If
    End Sub

    ''' <summary>
    ''' Sends the selected command number and the channel code mapped through IROutputChArr to the
    ''' module.
    ''' </summary>
    Private Sub btnRunCmd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        rtn = IR_API_Class.IR_MUDP_RunCommand(socketHandle, cboIrCmdNameArr.SelectedIndex() + 1, IROutputChArr(cboIROutputCh.SelectedIndex()))
        If rtn <> 0 Then
            MessageBox.Show("Error in calling IR_MUDP_RunCommand()", "Error")
        End If
    End Sub

    ''' <summary>
    ''' Clears the learned data of the selected command in the library only, then refreshes the
    ''' indicator; the indicator is refreshed even if the clear fails.
    ''' </summary>
    Private Sub btnClearOneIRDataInLib_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim moduleIndex As UShort = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP
        Dim IrCmdIndex As Integer = cboIrCmdNameArr.SelectedIndex()
        Dim rtn As Integer = IR_API_Class.IR_ClearOneIRLrnDataInAPI(IrCmdIndex + 1, moduleIndex)
        If rtn <> 0 Then
            MessageBox.Show("IR_ClearOneIRLrnDataInAPI() return error code = " + rtn.ToString(), "IR_ClearOneIRLrnDataInAPI Error")
        End If

        'Update the color of rectangle if there is IR cmd data exist
        cboIrCmdNameArr_DropDownClosed(sender, e)
    End Sub

    ''' <summary>
    ''' Reads the summary from the module itself over the socket, unlike the buffer read, and
    ''' updates IrCmdSummaryArr and both totals, which set how many commands the download and load
    ''' loops cover.
    ''' </summary>
    Private Sub btnGetIRCmdSummary_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim moduleIndex As UShort = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP
        Dim dataNum As Integer = 13
        Dim dataArr(dataNum - 1) As UShort '1st byte is the qty of device: 1~9, 2nd byte is the qty of total ir cmd: 1~512
                                        '3rd~11th bytes are the qty of cmd in the device: 1~512, not used are set to zero.
        Dim strMsg As String = String.Empty

        rtn = IR_API_Class.IR_MUDP_GetIRCmdSummary(socketHandle, moduleIndex, dataArr, dataArr.Length)
        For i As Integer = 0 To (dataArr.Length - 1)
            If (i = dataArr.Length - 1) Then
                strMsg = strMsg & dataArr(i).ToString()
            Else
                strMsg = strMsg & dataArr(i).ToString() + "-"
            End If
            IrCmdSummaryArr(i) = dataArr(i)
        Next

        txtGetIRCmdSummaryRtn.Text = rtn.ToString()
        txtGetIRCmdSummary.Text = strMsg
        IrDeviceTotalQty = dataArr(0)
        IrCmdCurrTotalCmd = dataArr(1)
    End Sub

    ''' <summary>
    ''' Writes the library's summary into the module's flash after a Yes/No confirmation.
    ''' </summary>
    Private Sub btnSetIRCmdSummary_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        Dim moduleIndex As UShort = IR_API_Class.IRSearchModuleIndex.IR_712_MTCP
        Dim msgBoxRtn As MessageBoxResult
        Dim msg As String = "Before pressing this button, press the ""btnSetIRCmdSummaryBuff"" button in advance in group Step 4 to update the IR cmd summary if necessary. " & vbCrLf & _
                            "This button will write the IR command summary in the library buffer " & vbCrLf & _
                            "to the flash memory of the IR module." & vbCrLf & _
                            "Are you sure to proceed?" & vbCrLf

        msgBoxRtn = MessageBox.Show(msg, "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning)
        If msgBoxRtn = MessageBoxResult.No Then
            Return
        End If

        ' First pushes the step-4 boxes into the library buffer, so the module receives what the
        ' boxes show rather than an older buffer.
        btnSetIRCmdSummaryBuff_Click(sender, e)
        rtn = IR_API_Class.IR_MUDP_SetIRCmdSummary(socketHandle, moduleIndex)
        txtSetIRCmdSummaryRtn.Text = rtn.ToString()
    End Sub

    ''' <summary>
    ''' Runs the download on a worker thread so the window stays responsive during the many round
    ''' trips to the module.
    ''' </summary>
    Private Sub btnDLOneIRDataToModule_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        thDwLDIR = New Thread(AddressOf DownloadIRProcess)
        thDwLDIR.Start()
    End Sub

    ''' <summary>
    ''' Sends commands 1 to IrCmdCurrTotalCmd one at a time and stops at the first nonzero return,
    ''' leaving the progress box at the last command that succeeded. With the seeded total of 6 it
    ''' makes six calls.
    ''' </summary>
    Private Sub DownloadIRProcess()
        Dim rtn As Integer = 0
        For ii As Integer = 0 To IrCmdCurrTotalCmd - 1
            rtn = IR_API_Class.IR_MUDP_DLOneIRDataToModule(socketHandle, (ii + 1))
            If rtn <> 0 Then
                MessageBox.Show("Failed to download IR cmds", "Download Error")
                Exit Sub
            End If

            Dim cmdDone As Integer = ii + 1
            ' The progress box belongs to the window's thread, so the count is handed over through
            ' the dispatcher instead of being set from this worker thread.
            Me.Dispatcher.BeginInvoke(New Callback(Sub() Update_txtIRCmdQtyCurr(cmdDone)), {})
            Thread.Sleep(50)
        Next
        MessageBox.Show("Download " + IrCmdCurrTotalCmd.ToString() + " IR cmds to the IR modules successfully.", "Download OK")
    End Sub

    Private Sub Update_txtIRCmdQtyCurr(cmdDone As Integer)
        txtIRCmdQtyCurr.Text = cmdDone.ToString()
    End Sub

    Private Sub btnLDOneIRDataToAPI_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        thLDIR = New Thread(AddressOf LoadIRProcess)
        thLDIR.Start()
    End Sub

    ''' <summary>
    ''' Mirror of DownloadIRProcess: loads commands 1 to IrCmdCurrTotalCmd from the module back into
    ''' the library, stops at the first failure, and reports progress through the dispatcher.
    ''' </summary>
    Private Sub LoadIRProcess()
        Dim rtn As Integer = 0
        For ii As Integer = 0 To IrCmdCurrTotalCmd - 1
            rtn = IR_API_Class.IR_MUDP_LDOneIRDataToAPI(socketHandle, ii + 1)
            If rtn <> 0 Then
                MessageBox.Show("Failed to load IR cmds", "load Error")
                Exit Sub
            End If

            Dim cmdDone As Integer = ii + 1
            Me.Dispatcher.BeginInvoke(New Callback(Sub() Update_txtIRCmdQtyCurr(cmdDone)), {})
            Thread.Sleep(50)
        Next
        MessageBox.Show("Load " + IrCmdCurrTotalCmd.ToString() + " IR cmds back to the IR API library successfully.", "Load back OK")
    End Sub

    Private Sub btnEmitIRCmd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        ' Uses the plain 1-to-512 command selector and the second channel selector, not the named
        ' command list.
        rtn = IR_API_Class.IR_MUDP_EmitIrSignal(socketHandle, cboIRCmdNo.SelectedIndex() + 1, IROutputChArr(cboIROutputCh2.SelectedIndex()))
    End Sub

    Private Sub btnSaveIRCmdToFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        ' Saves the library's IR commands to the path in the text box; a nonzero return code means
        ' failure and is also shown.
        rtn = IR_API_Class.IR_SaveIRCmdsToFile(txtFilePath_Save.Text)
        txtSaveIRCmdToFileRtn.Text = rtn.ToString()
        If rtn <> 0 Then
            MessageBox.Show("Save failed.")
        End If
    End Sub

    Private Sub btnLoadIRCmdToFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtn As Integer = 0
        rtn = IR_API_Class.IR_LoadIRCmdsFromFile(txtFilePath_Load.Text)
        txtLoadIRCmdToFileRtn.Text = rtn.ToString()
        If rtn <> 0 Then
            MessageBox.Show("Load failed.")
        End If
    End Sub

    ''' <summary>
    ''' Shows the library's Modbus receive timeout; the set button writes the box's value back, and
    ''' UShort.Parse throws if the box isn't a number from 0 to 65535.
    ''' </summary>
    Private Sub btnGetMBRecvTOut_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rtnTOut As Integer = 0
        rtnTOut = IR_API_Class.IR_MUDP_GetModbusRecvTimeout()
        txtRecvTout1.Text = rtnTOut.ToString()
    End Sub

    Private Sub btnSetMBRecvTOut_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        IR_API_Class.IR_MUDP_SetModbusRecvTimeout(UShort.Parse(txtRecvTout1.Text))
    End Sub

    ''' <summary>
    ''' All eleven count boxes share this handler. It derives the total and the device count from
    ''' them. Counts 1, 2, 3 give a total of 6 and 3 devices. An empty or non-numeric box counts as
    ''' 0. The device count is the last box above 0, as the summary is positional.
    ''' </summary>
    Private Sub txtIRCmdQtyDevice1_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' The Is Nothing tests let this run while the window is still being built and some count
        ' boxes are not yet assigned.
        Dim total As Integer = 0
        Dim IrCmdByDeviceQty As Integer = 0
        Dim deviceQty As Integer = 0

        If txtIRCmdQtyDevice1 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice1.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        ' deviceQty is overwritten by each later box above 0, so counts 1, 0, 3 still give 3
        ' devices and a total of 4.
        If IrCmdByDeviceQty > 0 Then deviceQty = 1

        If txtIRCmdQtyDevice2 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice2.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 2

        If txtIRCmdQtyDevice3 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice3.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 3

        If txtIRCmdQtyDevice4 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice4.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 4

        If txtIRCmdQtyDevice5 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice5.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 5

        If txtIRCmdQtyDevice6 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice6.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 6

        If txtIRCmdQtyDevice7 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice7.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 7

        If txtIRCmdQtyDevice8 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice8.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 8

        If txtIRCmdQtyDevice9 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice9.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 9

        If txtIRCmdQtyDevice10 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice10.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 10

        If txtIRCmdQtyDevice11 Is Nothing OrElse Not Short.TryParse(txtIRCmdQtyDevice11.Text, IrCmdByDeviceQty) Then IrCmdByDeviceQty = 0
        total = total + IrCmdByDeviceQty
        If IrCmdByDeviceQty > 0 Then deviceQty = 11

        txtIRCmdQtyTotal.Text = total.ToString()
        txtDeviceQty.Text = deviceQty.ToString()
    End Sub

    ''' <summary>
    ''' Change the color of rectangle according to ir cmd data exist in the API library
    ''' </summary>
    Private Sub cboIrCmdNameArr_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs)
        ' The library reports 1 when the command slot holds IR data; any other value shows white.
        Dim IrDataExist As Integer = 0

        '[In]IR cmd array = 1 because the index starts by 0
        IrDataExist = IR_API_Class.IR_ChkIrDataExistInBuffer(cboIrCmdNameArr.SelectedIndex() + 1)
        If IrDataExist = 1 Then    'Red color
            Rect1.Fill = New SolidColorBrush(Colors.Red)
        Else     'White color
            Rect1.Fill = New SolidColorBrush(Colors.White)
        End If
    End Sub

    ''' <summary>
    ''' Same check as cboIrCmdNameArr_DropDownClosed, run on every selection change, including
    ''' changes made from code such as the device-list jump.
    ''' </summary>
    Private Sub cboIrCmdNameArr_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim IrDataExist As Integer = 0

        '[In]IR cmd array = 1 because the index starts by 0
        IrDataExist = IR_API_Class.IR_ChkIrDataExistInBuffer(cboIrCmdNameArr.SelectedIndex() + 1)
        If IrDataExist = 1 Then    'red color
            Rect1.Fill = New SolidColorBrush(Colors.Red)
        Else     'white color
            Rect1.Fill = New SolidColorBrush(Colors.White)
        End If
    End Sub

    ''' <summary>
    ''' Jumps the command list to the first command of the chosen device by adding up the counts of
    ''' the devices before it. With counts 1, 2, 3, choosing A/C (index 2) gives offset 1 + 2 = 3,
    ''' which selects "4_Power Toggle". Index 0 or -1 gives offset 0.
    ''' </summary>
    Private Sub cboDeviceName_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs)
        Dim cbo As ComboBox = CType(sender, ComboBox)
        Dim IrCmdIndexOffset As Integer = 0
        For i As Integer = 0 To (cbo.SelectedIndex - 1)
            IrCmdIndexOffset = IrCmdIndexOffset + IrCmdSummaryArr(i + 2)
        Next
        cboIrCmdNameArr.SelectedIndex = IrCmdIndexOffset
    End Sub
End Class
