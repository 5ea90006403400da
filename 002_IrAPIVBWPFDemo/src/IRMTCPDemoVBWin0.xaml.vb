' Drives an IR module over Ethernet from a WPF window. The handlers pick a host network adapter,
' search for modules, open and connect a TCP socket, read and write the module's network settings,
' and learn, store, transfer and emit IR commands. Fields carry state from one click to the next:
' socketHandle goes from the socket-creating handlers to every IR_MTCP_ call, moduleCnt from the
' search gates the info query, and IrCmdSummaryArr with its two totals drives refresh, device
' selection and the transfer threads. The expected order is choose adapter, search, create socket,
' connect, then run settings and IR operations. IPv4 addresses are packed into a UInteger, with
' the first dotted byte in the top 8 bits.
Imports IrAPI_VBWPFDemo.IR_API_Class
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class IRMTCPDemoVBWin0

    ''' <summary>
    ''' Set only by the two socket-creating handlers and passed to every IR_MTCP_ call, so it stays
    ''' 0 until one of them runs. A new socket replaces the stored handle.
    ''' </summary>
    Dim socketHandle As Integer = 0
    ''' <summary>
    ''' Starts at 1 and is refreshed from the connect net ID combo each time basic settings are
    ''' read.
    ''' </summary>
    Dim mbNetID As Byte = 1
    ''' <summary>
    ''' Packed from the four connect IP boxes when Connect is clicked. For example, 10, 0, 1, 2
    ''' gives &amp;H0A000102.
    ''' </summary>
    Dim serverIP As UInteger = 0
    ''' <summary>
    ''' The module count written by the search call. Zero blocks the module info query, and the info
    ''' index is checked against it.
    ''' </summary>
    Dim moduleCnt As Byte = 0

    ''' <summary>
    ''' Maps an output channel combo index to the value sent with a command. Index 0 ("1") gives 1,
    ''' index 1 ("2") gives 2, and index 2 ("1 + 2") gives 3.
    ''' </summary>
    Dim IROutputChArr() As Byte = {1, 2, 3}
    ''' <summary>
    ''' Eleven slots, indices 0 to 10, of which only the first three are filled at load. The empty
    ''' ones still get combo entries such as "4_".
    ''' </summary>
    Dim deviceNameArr(10) As String
    ''' <summary>
    ''' 512 slots, so index n names command number n + 1. Only indices 0 to 5 are filled, and the
    ''' rest appear as entries such as "7_".
    ''' </summary>
    Dim cmdNameArr(511) As String
    ''' <summary>
    ''' Holds the same 1, 2, 3 per-device split that the Loaded handler writes into the summary.
    ''' </summary>
    Dim irCmdQtyInDevice() As Integer = {1, 2, 3}
    ''' <summary>
    ''' Mirrors summary element 0. It is updated whenever a summary is read or set.
    ''' </summary>
    Dim IrDeviceTotalQty As Integer = 3
    ''' <summary>
    ''' Mirrors summary element 1. The download and load threads transfer commands 1 through this
    ''' value, so it must be current before either thread starts.
    ''' </summary>
    Dim IrCmdCurrTotalCmd As Integer = 6
    ''' <summary>
    ''' Thirteen elements in the summary layout: [0] device qty, [1] total command qty, and [2] to
    ''' [12] the command counts of devices 1 to 11. Refresh and device selection read it, so it must
    ''' be kept in step with the library summary.
    ''' </summary>
    Dim IrCmdSummaryArr(12) As Integer

    ''' <summary>
    ''' A new thread is created per click, and these fields keep only the latest one.
    ''' </summary>
    Dim thDwLDIR As Thread
    Dim thLDIR As Thread

#Region "Initialize_Sub"

    ''' <summary>
    ''' Fills every combo, then seeds the library with a default summary of three devices holding 1,
    ''' 2 and 3 commands and names those six commands. Commands are numbered across devices in
    ''' order: TV owns command 1, Audio owns 2 and 3, and A/C owns 4 to 6.
    ''' </summary>
    Private Sub IRMTCPUtilWin0_Loaded(sender As Object, e As RoutedEventArgs)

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
        ' Item i holds ID i + 1. This is why other handlers add 1 to SelectedIndex before sending
        ' an ID and subtract 1 from a received ID.
        For i As Integer = 1 To 247
            cboMBNetID1.Items.Add(i.ToString)
            cboMBNetID.Items.Add(i.ToString)
            cboMBNetID_S.Items.Add(i.ToString)
        Next

        cboMBNetID1.SelectedIndex = 0
        cboMBNetID.SelectedIndex = 0

        cboHwMode_S.Items.Clear()
        cboHwMode_S.Items.Add("OP")
        cboHwMode_S.Items.Add("Init/FW")

        cboWriteAction.Items.Add("No Set")
        cboWriteAction.Items.Add("Set & Reboot")
        cboWriteAction.Items.Add("Set & No Reboot")
        ' Defaults the write option to "Set & Reboot", index 1.
        cboWriteAction.SelectedIndex = 1

        cboIRCmdNo.Items.Clear()
        cboIRCmdNo2.Items.Clear()
        ' Item i is command number i + 1. Handlers send SelectedIndex + 1, so the 1 to 512 order
        ' must stay.
        For i As Integer = 1 To 512
            cboIRCmdNo.Items.Add((i).ToString)
            cboIRCmdNo2.Items.Add((i).ToString)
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

        deviceNameArr(0) = "TV"
        deviceNameArr(1) = "Audio"
        deviceNameArr(2) = "A/C"
        cboDeviceName.Items.Clear()
        For i As Integer = 0 To deviceNameArr.Length - 1
            cboDeviceName.Items.Add((i + 1).ToString & "_" & deviceNameArr(i))
        Next
        cboDeviceName.SelectedIndex = 0

        ' The name indices line up with command numbers 1 to 6 under the 1, 2, 3 split. Index 0
        ' belongs to TV, 1 and 2 to Audio, and 3 to 5 to A/C.
        cmdNameArr(0) = "Power Toggle"
        cmdNameArr(1) = "Vol+"
        cmdNameArr(2) = "Vol-"

        cmdNameArr(3) = "Power Toggle"
        cmdNameArr(4) = "Temperature+"
        cmdNameArr(5) = "Wind Direction"

        cboIrCmdNameArr.Items.Clear()
        For i As Integer = 0 To cmdNameArr.Length - 1
            cboIrCmdNameArr.Items.Add((i + 1).ToString & "_" & cmdNameArr(i))
        Next
        cboIrCmdNameArr.SelectedIndex = 0

        Dim retVal As Integer = 0
        Dim moduleIndex As UShort = IRSearchModuleIndex.IR_712_MTCP
        Dim cmdSummaryArrLength As UShort = 13
        Dim cmdSummaryArr(cmdSummaryArrLength - 1) As UShort

        'Set Command Summary Information
        IrCmdSummaryArr(0) = 3  'device Qty
        ' Each value goes both to the field, which later handlers read, and to the local array
        ' sent to the library. The two copies must match.
        cmdSummaryArr(0) = 3
        IrCmdSummaryArr(1) = 6  'Total Cmd Qty in total API
        cmdSummaryArr(1) = 6
        IrCmdSummaryArr(2) = 1  'device 1 
        cmdSummaryArr(2) = 1
        IrCmdSummaryArr(3) = 2  'device 2 
        cmdSummaryArr(3) = 2
        IrCmdSummaryArr(4) = 3  'device 3 
        cmdSummaryArr(4) = 3

        ' Elements 5 to 12 of the local array stay 0, so devices 4 to 11 start with no commands.
        retVal = IR_SetIRCmdSummaryBuffer(moduleIndex, cmdSummaryArr, cmdSummaryArrLength)

        'Set Device Cmd Name
        Dim devNameLibBufLen As UShort = 100
        Dim devNameLibraryBuf(devNameLibBufLen - 1) As Byte
        Dim cmdNameLibBufLen As UShort = 100
        Dim cmdNameLibraryBuf(cmdNameLibBufLen - 1) As Byte

        ' A command's number is the sum of the counts of earlier devices plus j + 1, and the same
        ' offset picks its name. For Audio (i = 1) with j = 1, that is 1 + 1 + 1 = 3, and
        ' cmdNameArr(2) gives "Vol-". The cases cover only devices 0 to 2, so a larger device qty
        ' would name nothing further here.
        For i As Integer = 0 To cmdSummaryArr(0) - 1
            Select Case i
                Case 0
                    For j As Integer = 0 To cmdSummaryArr(2) - 1
                        Dim myNewDeviceName() As Byte = System.Text.Encoding.UTF8.GetBytes(deviceNameArr(i))
                        Dim myNewCmdName() As Byte = System.Text.Encoding.UTF8.GetBytes(cmdNameArr(j))
                        retVal = IR_SetIrDevCmdNameInBuffer(j + 1, myNewDeviceName, myNewDeviceName.Length, myNewCmdName, myNewCmdName.Length)
                    Next
                Case 1
                    For j As Integer = 0 To cmdSummaryArr(3) - 1
                        Dim myNewDeviceName() As Byte = System.Text.Encoding.UTF8.GetBytes(deviceNameArr(i))
                        Dim myNewCmdName() As Byte = System.Text.Encoding.UTF8.GetBytes(cmdNameArr(j + cmdSummaryArr(2)))
                        retVal = IR_SetIrDevCmdNameInBuffer(j + cmdSummaryArr(2) + 1, myNewDeviceName, myNewDeviceName.Length, myNewCmdName, myNewCmdName.Length)
                    Next

                Case 2
                    For j As Integer = 0 To cmdSummaryArr(4) - 1
                        Dim myNewDeviceName() As Byte = System.Text.Encoding.UTF8.GetBytes(deviceNameArr(i))
                        Dim myNewCmdName() As Byte = System.Text.Encoding.UTF8.GetBytes(cmdNameArr(j + cmdSummaryArr(2) + cmdSummaryArr(3)))
                        retVal = IR_SetIrDevCmdNameInBuffer(j + cmdSummaryArr(2) + cmdSummaryArr(3) + 1, myNewDeviceName, myNewDeviceName.Length, myNewCmdName, myNewCmdName.Length)
                    Next
            End Select
        Next

        ' The list is fixed at 0 to 9 whatever the search found, which is why the info handler
        ' checks the index against moduleCnt.
        cboModuleInfoIndex.Items.Clear()
        For i As Integer = 0 To 9
            cboModuleInfoIndex.Items.Add(i.ToString)
        Next
        cboModuleInfoIndex.SelectedIndex = 0

        ' Rect1 signals whether the selected command has data in the buffer: red for yes, white
        ' otherwise. It starts white.
        Rect1.Fill = New SolidColorBrush(Colors.White)

    End Sub

#End Region

#Region "Search & Get Information Sub"

    ''' <summary>
    ''' Counts the adapters, then offers each one in turn with its IP and description. The first one
    ''' the user confirms fills the host adapter boxes, which the search and the adapter-bound
    ''' socket handler then read.
    ''' </summary>
    Private Sub btnGetInterfaces_Click(sender As Object, e As RoutedEventArgs)

        Dim ret As Integer = 0
        Dim interfaceCounts As Integer = 0
        ret = IR_ChkNIC(interfaceCounts)
        MessageBox.Show("Number of NICs = " & interfaceCounts.ToString, "Check NIC")

        ' Each adapter's description comes back in this buffer. readLength bounds the ASCII
        ' decode, so unused trailing bytes are not shown.
        Const inqRecordLength As UShort = 133
        Dim infoBuf(inqRecordLength - 1) As Byte
        Dim readLength As Integer = 0
        Dim IP4 As UInteger
        IP4 = 0
        Dim msip(3) As Byte
        Dim retStr As String

        For i As Integer = 0 To interfaceCounts - 1
            ret = IR_GetNICInfo(CByte(i), infoBuf, inqRecordLength, readLength, IP4)
            ' Each shift moves one byte to the bottom, and Mod 256 keeps only those 8 bits. For
            ' example, &H0A000102 splits into 10, 0, 1, 2.
            msip(0) = (IP4 >> 24) Mod 256
            msip(1) = (IP4 >> 16) Mod 256
            msip(2) = (IP4 >> 8) Mod 256
            msip(3) = IP4 Mod 256

            retStr = String.Format("NIC IPAddr = 0x" & IP4.ToString("X") & " := " & msip(0).ToString & "." & msip(1).ToString & "." & msip(2).ToString & "." & msip(3).ToString & vbCrLf &
                                 "NIC Description = {0}" & vbCrLf & vbCrLf &
                                 "Is this IP address of NIC for IR module connection?",
                                         System.Text.Encoding.ASCII.GetString(infoBuf, 0, readLength))
            Dim mbRet As MessageBoxResult = MessageBox.Show(retStr, "Check IP Address of Network Adapter", MessageBoxButton.YesNo, MessageBoxImage.Information)

            ' Exit For stops at the first confirmed adapter. If none is confirmed, the host boxes
            ' keep their previous text.
            If mbRet = MessageBoxResult.Yes Then
                Me.txtIPNICByte0.Text = msip(0).ToString
                Me.txtIPNICByte1.Text = msip(1).ToString
                Me.txtIPNICByte2.Text = msip(2).ToString
                Me.txtIPNICByte3.Text = msip(3).ToString
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets the count, packs the host adapter IP from its four boxes and searches through that
    ''' adapter. UInt32.Parse throws on an empty or non-numeric box. A box value above 255 spills
    ''' into the neighbouring byte's bits.
    ''' </summary>
    Private Sub btnSearchModule_Click(sender As Object, e As RoutedEventArgs)

        moduleCnt = 0
        ' The initial constant is overwritten by the parsed boxes before any use.
        Dim IPHostNIC As UInteger = &HC0A80F7CUI

        IPHostNIC = (UInt32.Parse(txtIPNICByte0.Text) << 24) Or
                    (UInt32.Parse(txtIPNICByte1.Text) << 16) Or
                    (UInt32.Parse(txtIPNICByte2.Text) << 8) Or
                    UInt32.Parse(txtIPNICByte3.Text)
        ' moduleCnt is passed in, and the count shown afterward is read back from it.
        IR_EthSearchModules(IPHostNIC, moduleCnt, 500)
        MessageBox.Show("Number of IR modules = " & moduleCnt.ToString)

    End Sub


    Private Sub btnGetModuleInfo_Click(sender As Object, e As RoutedEventArgs)

        If moduleCnt = 0 Then
            MessageBox.Show("No modules found" & vbCrLf + "Click the ""Search IR-712-MTCP"" first.", "Error",
                            MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The index comes from a fixed 0 to 9 list, so it is checked against the count found.
        Dim moduleIndex As UShort = UShort.Parse(cboModuleInfoIndex.Text)
        If moduleIndex >= moduleCnt Then
            MessageBox.Show("Number of IR modules = " & moduleCnt.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Fetches the search record for the chosen index and unpacks its packed fields into the
        ' read-only info boxes. It also copies the IP and net ID into the connect controls, so a
        ' following Connect targets this module.
        Dim myResp As SearchRespEth
        myResp = New SearchRespEth
        IR_EthGetSearchModuleInfo(moduleIndex, myResp)

        ' IR_712_MTCP is the code this file treats as IR-712-MTCP everywhere, and any other code
        ' shows "???".
        txtModuleName_S.Text = If(myResp.ucModIndex = IRSearchModuleIndex.IR_712_MTCP, "IR-712-MTCP", "???")

        ' 0 selects Static and 1 selects DHCP, matching the combo order. Any other value leaves
        ' nothing selected.
        Select Case myResp.ucAddrType
            Case 0
                cboAddrType_S.SelectedIndex = 0
            Case 1
                cboAddrType_S.SelectedIndex = 1
            Case Else
                cboAddrType_S.SelectedIndex = -1

        End Select
        txtIPByte0_S.Text = ((myResp.ulIPAddr >> 24) Mod 256).ToString
        txtIPByte1_S.Text = ((myResp.ulIPAddr >> 16) Mod 256).ToString
        txtIPByte2_S.Text = ((myResp.ulIPAddr >> 8) Mod 256).ToString
        txtIPByte3_S.Text = ((myResp.ulIPAddr >> 0) Mod 256).ToString

        Me.txtIPConnByte0.Text = ((myResp.ulIPAddr >> 24) Mod 256).ToString
        Me.txtIPConnByte1.Text = ((myResp.ulIPAddr >> 16) Mod 256).ToString
        Me.txtIPConnByte2.Text = ((myResp.ulIPAddr >> 8) Mod 256).ToString
        Me.txtIPConnByte3.Text = ((myResp.ulIPAddr >> 0) Mod 256).ToString

        txtMaskByte0_S.Text = ((myResp.ulMaskAddr >> 24) Mod 256).ToString
        txtMaskByte1_S.Text = ((myResp.ulMaskAddr >> 16) Mod 256).ToString
        txtMaskByte2_S.Text = ((myResp.ulMaskAddr >> 8) Mod 256).ToString
        txtMaskByte3_S.Text = ((myResp.ulMaskAddr >> 0) Mod 256).ToString
        txtGWByte0_S.Text = ((myResp.ulGWAddr >> 24) Mod 256).ToString
        txtGWByte1_S.Text = ((myResp.ulGWAddr >> 16) Mod 256).ToString
        txtGWByte2_S.Text = ((myResp.ulGWAddr >> 8) Mod 256).ToString
        txtGWByte3_S.Text = ((myResp.ulGWAddr >> 0) Mod 256).ToString

        ' Net ID n selects item n - 1 in both combos, which relies on the 1 to 247 item order.
        cboMBNetID_S.SelectedIndex = myResp.ucNetID - 1
        cboMBNetID1.SelectedIndex = myResp.ucNetID - 1

        txtIdleTOut_S.Text = myResp.ulIdleTOut.ToString

        ' The version is the low three bytes, printed high to low. For example, &H010203 shows as
        ' "1.2.3".
        txtFwVer_S.Text = ((myResp.ulFwVer >> 16) Mod 256).ToString & "." & ((myResp.ulFwVer >> 8) Mod 256).ToString & "." & ((myResp.ulFwVer >> 0) Mod 256).ToString
        ' 0 selects "OP", and any nonzero mode selects "Init/FW".
        cboHwMode_S.SelectedIndex = If(myResp.ucHwMode = 0, 0, 1)

        ' The 48-bit MAC is split high byte first, from bits 47 to 40 down to bits 7 to 0. Each
        ' byte is shown as two lowercase hex digits, so 10 shows as "0a".
        txtMACByte0_S.Text = Convert.ToByte((myResp.dwlMacAddr >> 40) Mod 256).ToString("x2")
        txtMACByte1_S.Text = Convert.ToByte((myResp.dwlMacAddr >> 32) Mod 256).ToString("x2")
        txtMACByte2_S.Text = Convert.ToByte((myResp.dwlMacAddr >> 24) Mod 256).ToString("x2")
        txtMACByte3_S.Text = Convert.ToByte((myResp.dwlMacAddr >> 16) Mod 256).ToString("x2")
        txtMACByte4_S.Text = Convert.ToByte((myResp.dwlMacAddr >> 8) Mod 256).ToString("x2")
        txtMACByte5_S.Text = Convert.ToByte((myResp.dwlMacAddr) Mod 256).ToString("x2")

    End Sub

    ''' <summary>
    ''' Blanks the info boxes. The net ID resets to the first item (ID 1) rather than to no
    ''' selection, and the connect boxes are left alone.
    ''' </summary>
    Private Sub btnClearInfoCtrls_Click(sender As Object, e As RoutedEventArgs)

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


#End Region

#Region "Connect Sub"

    ''' <summary>
    ''' Stores the new handle for every later IR_MTCP_ call and shows it.
    ''' </summary>
    Private Sub btnTCPNew_Click(sender As Object, e As RoutedEventArgs)

        socketHandle = IR_MTCP_TCPNew()
        MessageBox.Show("Socket handle = " & socketHandle.ToString)

    End Sub

    ''' <summary>
    ''' Same as plain socket creation, but passes the host adapter IP packed from its four boxes.
    ''' That IP must be set first, for example by the adapter check.
    ''' </summary>
    Private Sub btnTCPNew1_Click(sender As Object, e As RoutedEventArgs)

        Dim IPHostNIC As UInteger = &HC0A80F7CUI
        IPHostNIC = (UInt32.Parse(txtIPNICByte0.Text) << 24) Or
           (UInt32.Parse(txtIPNICByte1.Text) << 16) Or
           (UInt32.Parse(txtIPNICByte2.Text) << 8) Or
           UInt32.Parse(txtIPNICByte3.Text)

        socketHandle = IR_MTCP_TCPNew1(IPHostNIC)
        MessageBox.Show("Socket handle = " & socketHandle.ToString)

    End Sub

    ''' <summary>
    ''' Packs the target IP from the connect boxes, low byte first, and connects with net ID
    ''' SelectedIndex + 1 and the timeout box value. Return 0 is success, &amp;H2D is reported as a
    ''' timeout failure, and any other code is reported as a function error.
    ''' </summary>
    Private Sub btnTCPConnect_Click(sender As Object, e As RoutedEventArgs)

        serverIP = UInt32.Parse(txtIPConnByte3.Text) Or (UInt32.Parse(txtIPConnByte2.Text) << 8) Or
                   (UInt32.Parse(txtIPConnByte1.Text) << 16) Or (UInt32.Parse(txtIPConnByte0.Text) << 24)
        Dim retCode As Integer = IR_MTCP_Connect(socketHandle, serverIP, cboMBNetID1.SelectedIndex + 1, UShort.Parse(txtConnTout.Text))

        If retCode = 0 Then
            MessageBox.Show("Connect to IR-712-MTCP successfully!", "Connection")
        ElseIf retCode = &H2D Then
            MessageBox.Show("Failed to connect to IR-712-MTCP!", "Timeout")
        Else
            MessageBox.Show("Function error!", "Error")
        End If

    End Sub

    ''' <summary>
    ''' Closes the stored handle, and socketHandle keeps its old value afterward. A new socket must
    ''' be created before reconnecting.
    ''' </summary>
    Private Sub btnCloseTCPSocket_Click(sender As Object, e As RoutedEventArgs)

        Dim tcpConn As Integer
        tcpConn = IR_MTCP_TCPClose(socketHandle)
        If tcpConn = 0 Then
            MessageBox.Show("Disconnect & Close OK.")
        Else
            MessageBox.Show("Disconnect & Close failed.")
        End If

    End Sub

    Private Sub btnChkModuleName_Click(sender As Object, e As RoutedEventArgs)
        Dim retCode As Integer = 0
        Dim moduleInd As UShort = 0
        retCode = IR_MTCP_ChkModuleName(socketHandle, moduleInd)
        ' The box is written only for IR_712_MTCP, and any other answer leaves the previous text.
        If moduleInd = IRSearchModuleIndex.IR_712_MTCP Then
            txtModuleIndex.Text = "IR-712-MTCP"
        End If
    End Sub

#End Region

#Region "Basic Setting Sub"

    ''' <summary>
    ''' Reads the module's basic settings into a fresh BasicSetParamsMTCP. The editable boxes are
    ''' filled only when the return is 0, so after a failure they keep their earlier values.
    ''' </summary>
    Private Sub btnMTCPGetBasicSettings_Click(sender As Object, e As RoutedEventArgs)

        Dim retCode As Integer = 0
        Dim basicParams As BasicSetParamsMTCP
        basicParams = New BasicSetParamsMTCP
        ' Byte.Parse takes the combo's item text, which is the 1 to 247 ID itself.
        mbNetID = Byte.Parse(cboMBNetID1.Text)
        retCode = IR_MTCP_GetBasicSetting(socketHandle, basicParams)

        If retCode = 0 Then
            Select Case basicParams.ucAddrType
                Case 0
                    Me.cboAddrType.SelectedIndex = 0
                Case 1
                    Me.cboAddrType.SelectedIndex = 1
                Case Else
                    Me.cboAddrType.SelectedIndex = -1
            End Select
            Me.txtIPByte0.Text = ((basicParams.ulIPAddr >> 24) Mod 256).ToString
            Me.txtIPByte1.Text = ((basicParams.ulIPAddr >> 16) Mod 256).ToString
            Me.txtIPByte2.Text = ((basicParams.ulIPAddr >> 8) Mod 256).ToString
            Me.txtIPByte3.Text = ((basicParams.ulIPAddr >> 0) Mod 256).ToString
            Me.txtMaskByte0.Text = ((basicParams.ulMaskAddr >> 24) Mod 256).ToString
            Me.txtMaskByte1.Text = ((basicParams.ulMaskAddr >> 16) Mod 256).ToString
            Me.txtMaskByte2.Text = ((basicParams.ulMaskAddr >> 8) Mod 256).ToString
            Me.txtMaskByte3.Text = ((basicParams.ulMaskAddr >> 0) Mod 256).ToString
            Me.txtGWByte0.Text = ((basicParams.ulGWAddr >> 24) Mod 256).ToString
            Me.txtGWByte1.Text = ((basicParams.ulGWAddr >> 16) Mod 256).ToString
            Me.txtGWByte2.Text = ((basicParams.ulGWAddr >> 8) Mod 256).ToString
            Me.txtGWByte3.Text = ((basicParams.ulGWAddr >> 0) Mod 256).ToString
            ' A read net ID n selects item n - 1.
            Me.cboMBNetID.SelectedIndex = basicParams.ucNetID - 1
            Me.txtIdleTOut.Text = basicParams.ulIdleTOut.ToString
            Me.txtGapTime.Text = basicParams.usGapTime.ToString
            MessageBox.Show("Get Basic Settings OK", "OK")
        Else
            MessageBox.Show("Error in IR_MTCP_GetBasicSetting()", "Fail")
        End If

    End Sub

    ''' <summary>
    ''' Builds a BasicSetParamsMTCP from the editable boxes and sends it with the write option.
    ''' Every box is parsed, so any empty box, for example after Clear, throws before the call is
    ''' made.
    ''' </summary>
    Private Sub btnMTCPSetBasicSettings_Click(sender As Object, e As RoutedEventArgs)

        Dim newIPAddr As UInteger
        newIPAddr = 0
        Dim retCode As Integer = 0
        Dim basicParams As BasicSetParamsMTCP
        Dim bWriteModule As Byte

        If cboWriteAction.SelectedIndex = -1 Then
            MessageBox.Show("Please select ""Set Options"" combobox first!", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If

        basicParams = New BasicSetParamsMTCP
        ' The combo index is the address type itself.
        basicParams.ucAddrType = cboAddrType.SelectedIndex '0 ==> Static, 1 ==> DHCP
        ' Box 3 goes in the low byte and box 0 in the high byte. For example, 10, 0, 1, 2 packs to
        ' &H0A000102. The mask and gateway are packed the same way.
        newIPAddr = (UInt32.Parse(txtIPByte3.Text) << 0) Or
                    (UInt32.Parse(txtIPByte2.Text) << 8) Or
                    (UInt32.Parse(txtIPByte1.Text) << 16) Or
                    (UInt32.Parse(txtIPByte0.Text) << 24)
        basicParams.ulIPAddr = newIPAddr
        newIPAddr = (UInt32.Parse(txtMaskByte3.Text) << 0) Or
                    (UInt32.Parse(txtMaskByte2.Text) << 8) Or
                    (UInt32.Parse(txtMaskByte1.Text) << 16) Or
                    (UInt32.Parse(txtMaskByte0.Text) << 24)
        basicParams.ulMaskAddr = newIPAddr
        newIPAddr = (UInt32.Parse(txtGWByte3.Text) << 0) Or
                    (UInt32.Parse(txtGWByte2.Text) << 8) Or
                    (UInt32.Parse(txtGWByte1.Text) << 16) Or
                    (UInt32.Parse(txtGWByte0.Text) << 24)
        basicParams.ulGWAddr = newIPAddr
        ' The net ID sent is SelectedIndex + 1.
        basicParams.ucNetID = cboMBNetID.SelectedIndex + 1
        basicParams.ulIdleTOut = UInt32.Parse(txtIdleTOut.Text)
        basicParams.usGapTime = UInt16.Parse(txtGapTime.Text)
        ' The write option index is passed as-is.
        bWriteModule = cboWriteAction.SelectedIndex 'the "Set Option" combobox, 0 ==> No Set, 1 ==> Set & Reboot, 2 ==> Set & No Reboot

        retCode = IR_MTCP_SetBasicSetting(socketHandle, basicParams, bWriteModule)

        If retCode <> 0 Then
            MessageBox.Show("Set error", "Error")
        Else
            MessageBox.Show("Set OK", "OK")
            ' Only for "Set & Reboot" are the new IP and net ID copied into the connect controls,
            ' so the next Connect targets the new address. Options 0 and 2 leave the connect
            ' controls as they were.
            Select Case cboWriteAction.SelectedIndex 'the "Set Option" combobox, 0 ==> No Set, 1 ==> Set & Reboot, 2 ==> Set & No Reboot
                Case 1
                    txtIPConnByte0.Text = txtIPByte0.Text
                    txtIPConnByte1.Text = txtIPByte1.Text
                    txtIPConnByte2.Text = txtIPByte2.Text
                    txtIPConnByte3.Text = txtIPByte3.Text
                    cboMBNetID1.SelectedIndex = cboMBNetID.SelectedIndex
                Case 0
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Resets the address type to Static and the net ID to ID 1, and blanks the rest. A Set right
    ''' after this throws on the empty boxes.
    ''' </summary>
    Private Sub btnClearSetting_Click(sender As Object, e As RoutedEventArgs)
        cboAddrType.SelectedIndex = 0
        Me.txtIPByte0.Text = String.Empty
        Me.txtIPByte1.Text = String.Empty
        Me.txtIPByte2.Text = String.Empty
        Me.txtIPByte3.Text = String.Empty
        Me.txtMaskByte0.Text = String.Empty
        Me.txtMaskByte1.Text = String.Empty
        Me.txtMaskByte2.Text = String.Empty
        Me.txtMaskByte3.Text = String.Empty
        Me.txtGWByte0.Text = String.Empty
        Me.txtGWByte1.Text = String.Empty
        Me.txtGWByte2.Text = String.Empty
        Me.txtGWByte3.Text = String.Empty
        Me.cboMBNetID.SelectedIndex = 0
        Me.txtIdleTOut.Text = String.Empty
        Me.txtGapTime.Text = String.Empty

    End Sub

    ''' <summary>
    ''' Writes preset values into the editable boxes only. Nothing reaches the module until Set is
    ''' clicked.
    ''' </summary>
    Private Sub txtBasicSettingDefault_Click(sender As Object, e As RoutedEventArgs)

        cboAddrType.SelectedIndex = 0
        Me.txtIPByte0.Text = "192"
        Me.txtIPByte1.Text = "168"
        Me.txtIPByte2.Text = "255"
        Me.txtIPByte3.Text = "1"
        Me.txtMaskByte0.Text = "255"
        Me.txtMaskByte1.Text = "255"
        Me.txtMaskByte2.Text = "0"
        Me.txtMaskByte3.Text = "0"
        Me.txtGWByte0.Text = "192"
        Me.txtGWByte1.Text = "168"
        Me.txtGWByte2.Text = "0"
        Me.txtGWByte3.Text = "254"
        Me.cboMBNetID.SelectedIndex = 0
        Me.txtIdleTOut.Text = "0"
        Me.txtGapTime.Text = "80"

    End Sub

    ''' <summary>
    ''' Shows the raw return code of the reboot call on the stored socket.
    ''' </summary>
    Private Sub btnReboot_Click(sender As Object, e As RoutedEventArgs)

        Dim retCode As Integer = 0
        retCode = IR_MTCP_RebootIRModule(socketHandle)

        MessageBox.Show("Reboot Module return = " & retCode.ToString)

    End Sub

#End Region

#Region "IR Command Operations"

    ''' <summary>
    ''' Reads the 13-element summary from the library buffer, shows it joined with dashes (the
    ''' default gives "3-6-1-2-3-0-0-0-0-0-0-0-0") and copies it into IrCmdSummaryArr and the two
    ''' totals. Refresh calls this handler too, so the dash message also appears there.
    ''' </summary>
    Private Sub btnGetIRCmdSummaryBuff_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim moduleIndex As UShort = IRSearchModuleIndex.IR_712_MTCP
        Dim cmdSummaryArrLength As UShort = 13
        Dim cmdSummaryArr(cmdSummaryArrLength - 1) As UShort
        Dim returnStr As String = String.Empty

        retVal = IR_GetIRCmdSummaryBuffer(moduleIndex, cmdSummaryArr, cmdSummaryArr.Length)
        For i As Integer = 0 To cmdSummaryArr.Length - 1
            If (i = cmdSummaryArr.Length - 1) Then
                returnStr = returnStr & cmdSummaryArr(i).ToString
            Else
                returnStr = returnStr & cmdSummaryArr(i).ToString & "-"
            End If
            '------save the history qty
            IrCmdSummaryArr(i) = cmdSummaryArr(i)
        Next

        ' These read-only "_G" boxes show the buffer copy. The editable boxes used by Set stay
        ' untouched.
        Me.txtDeviceQty_G.Text = cmdSummaryArr(0).ToString
        IrDeviceTotalQty = cmdSummaryArr(0)

        Me.txtIRCmdQtyTotal_G.Text = cmdSummaryArr(1).ToString
        IrCmdCurrTotalCmd = cmdSummaryArr(1)

        Me.txtIRCmdQtyDevice1_G.Text = cmdSummaryArr(2).ToString
        Me.txtIRCmdQtyDevice2_G.Text = cmdSummaryArr(3).ToString
        Me.txtIRCmdQtyDevice3_G.Text = cmdSummaryArr(4).ToString
        Me.txtIRCmdQtyDevice4_G.Text = cmdSummaryArr(5).ToString
        Me.txtIRCmdQtyDevice5_G.Text = cmdSummaryArr(6).ToString
        Me.txtIRCmdQtyDevice6_G.Text = cmdSummaryArr(7).ToString
        Me.txtIRCmdQtyDevice7_G.Text = cmdSummaryArr(8).ToString
        Me.txtIRCmdQtyDevice8_G.Text = cmdSummaryArr(9).ToString
        Me.txtIRCmdQtyDevice9_G.Text = cmdSummaryArr(10).ToString
        Me.txtIRCmdQtyDevice10_G.Text = cmdSummaryArr(11).ToString
        Me.txtIRCmdQtyDevice11_G.Text = cmdSummaryArr(12).ToString


        MessageBox.Show(returnStr, "Get dataArr")

    End Sub

    ''' <summary>
    ''' Parses the 13 editable boxes into a summary and writes it to the library buffer. It updates
    ''' the shared copy and totals, then shows each value as 4-digit hex, so 6 shows as "0006". An
    ''' empty, negative or non-numeric box throws before anything is sent.
    ''' </summary>
    Private Sub btnSetIRCmdSummaryBuff_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim moduleIndex As UShort = IRSearchModuleIndex.IR_712_MTCP
        Dim cmdSummaryArrLength As UShort = 13
        Dim cmdSummaryArr(cmdSummaryArrLength - 1) As UShort
        Dim returnStr As String = String.Empty

        ' The totals come straight from their boxes without being checked against the per-device
        ' counts. The per-device TextChanged handler keeps them derived when the counts are typed.
        cmdSummaryArr(0) = UShort.Parse(txtDeviceQty.Text)
        IrDeviceTotalQty = cmdSummaryArr(0)

        cmdSummaryArr(1) = UShort.Parse(txtIRCmdQtyTotal.Text)
        IrCmdCurrTotalCmd = cmdSummaryArr(1)

        cmdSummaryArr(2) = UShort.Parse(txtIRCmdQtyDevice1.Text)
        cmdSummaryArr(3) = UShort.Parse(txtIRCmdQtyDevice2.Text)
        cmdSummaryArr(4) = UShort.Parse(txtIRCmdQtyDevice3.Text)
        cmdSummaryArr(5) = UShort.Parse(txtIRCmdQtyDevice4.Text)
        cmdSummaryArr(6) = UShort.Parse(txtIRCmdQtyDevice5.Text)
        cmdSummaryArr(7) = UShort.Parse(txtIRCmdQtyDevice6.Text)
        cmdSummaryArr(8) = UShort.Parse(txtIRCmdQtyDevice7.Text)
        cmdSummaryArr(9) = UShort.Parse(txtIRCmdQtyDevice8.Text)
        cmdSummaryArr(10) = UShort.Parse(txtIRCmdQtyDevice9.Text)
        cmdSummaryArr(11) = UShort.Parse(txtIRCmdQtyDevice10.Text)
        cmdSummaryArr(12) = UShort.Parse(txtIRCmdQtyDevice11.Text)

        retVal = IR_SetIRCmdSummaryBuffer(moduleIndex, cmdSummaryArr, cmdSummaryArr.Length)
        For i As Integer = 0 To cmdSummaryArr.Length - 1
            returnStr = returnStr & cmdSummaryArr(i).ToString("X4") & " "
            '------save the history qty
            IrCmdSummaryArr(i) = cmdSummaryArr(i)
        Next

        MessageBox.Show(returnStr, "Set IR Cmd Summary to the library buffer.")

    End Sub

    ''' <summary>
    ''' Reads the device and command names stored for command number SelectedIndex + 1 into 100-byte
    ''' buffers. The returned lengths bound the UTF-8 decode.
    ''' </summary>
    Private Sub btnGetIrDevCmdNameInBuffer_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim deviceNameLibraryBuf(99) As Byte
        Dim cmdNameLibraryBuf(99) As Byte
        Dim readDeviceNameLength As UShort = 0
        Dim readCmdNameLength As UShort = 0

        retVal = IR_GetIrDevCmdNameInBuffer(cboIRCmdNo2.SelectedIndex + 1, deviceNameLibraryBuf, deviceNameLibraryBuf.Length, readDeviceNameLength, cmdNameLibraryBuf, cmdNameLibraryBuf.Length, readCmdNameLength)
        txtIRDevNameGet.Text = System.Text.Encoding.UTF8.GetString(deviceNameLibraryBuf, 0, readDeviceNameLength)
        txtIRCmdNameGet.Text = System.Text.Encoding.UTF8.GetString(cmdNameLibraryBuf, 0, readCmdNameLength)

    End Sub

    ''' <summary>
    ''' Stores UTF-8 bytes for the chosen command number. Lengths are byte counts, so a non-ASCII
    ''' character adds more than one.
    ''' </summary>
    Private Sub btnSetIrDevCmdNameInBuffer_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim deviceNameLibraryBuf() As Byte = System.Text.Encoding.UTF8.GetBytes(txtIRDevNameSet.Text)
        Dim cmdNameLibraryBuf() As Byte = System.Text.Encoding.UTF8.GetBytes(txtIRCmdNameSet.Text)

        retVal = IR_SetIrDevCmdNameInBuffer(cboIRCmdNo2.SelectedIndex + 1, deviceNameLibraryBuf, deviceNameLibraryBuf.Length, cmdNameLibraryBuf, cmdNameLibraryBuf.Length)

    End Sub

    ''' <summary>
    ''' Rebuilds both name combos from the library buffer by walking commands in summary order.
    ''' cmdCnt runs on across devices, so with 3, 6, 1, 2, 3 device 1 reads command 1, device 2
    ''' reads commands 2 to 3, and device 3 reads commands 4 to 6.
    ''' </summary>
    Private Sub btnRefreshIRDevCmdNameInLibBuf_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim deviceNameLibraryBuf(99) As Byte
        Dim cmdNameLibraryBuf(99) As Byte
        Dim readDeviceNameLength As UShort = 0
        Dim readCmdNameLength As UShort = 0
        Dim cmdCnt As UShort = 0
        btnGetIRCmdSummaryBuff_Click(sender, e)

        Me.cboDeviceName.Items.Clear()
        Me.cboIrCmdNameArr.Items.Clear()
        ' IrCmdSummaryArr was just refilled by the call above. A device qty above 11 would index
        ' past element 12 and throw. Each device name comes from the last command read for that
        ' device. A device with zero commands is listed without a name.
        For i As Integer = 0 To IrCmdSummaryArr(0) - 1
            ' Reset per device, so a device with no commands decodes zero bytes.
            readDeviceNameLength = 0
            For j As Integer = 0 To IrCmdSummaryArr(i + 2) - 1
                cmdCnt = cmdCnt + 1
                retVal = IR_GetIrDevCmdNameInBuffer(cmdCnt, deviceNameLibraryBuf, deviceNameLibraryBuf.Length, readDeviceNameLength, cmdNameLibraryBuf, cmdNameLibraryBuf.Length, readCmdNameLength)
                Me.cboIrCmdNameArr.Items.Add(cmdCnt.ToString() & "_" & System.Text.Encoding.UTF8.GetString(cmdNameLibraryBuf, 0, readCmdNameLength))
            Next
            Me.cboDeviceName.Items.Add((i + 1).ToString & "_" & System.Text.Encoding.UTF8.GetString(deviceNameLibraryBuf, 0, readDeviceNameLength))
        Next
        ' The first items are selected only when both lists have entries. Otherwise both combos
        ' are left with no selection.
        If ((Me.cboDeviceName.Items.Count <> 0) And (Me.cboIrCmdNameArr.Items.Count <> 0)) Then
            Me.cboDeviceName.SelectedIndex = 0
            Me.cboIrCmdNameArr.SelectedIndex = 0
        End If

    End Sub

#End Region

#Region "Learn Operations"

    ''' <summary>
    ''' Sends learn mode 1 on the stored socket. Only a nonzero return is reported.
    ''' </summary>
    Private Sub btnMTcpLrnON_Click(sender As Object, e As RoutedEventArgs)

        Dim retCode As Integer = 0
        retCode = IR_MTCP_LrnModeSet(socketHandle, 1)
        If retCode <> 0 Then
            MessageBox.Show("IR-Learn-ON failed", "Error")
        End If

    End Sub


    ''' <summary>
    ''' Sends learn mode 0, the counterpart of the ON handler.
    ''' </summary>
    Private Sub btnMTcpLrnOFF_Click(sender As Object, e As RoutedEventArgs)

        Dim retCode As Integer = 0
        retCode = IR_MTCP_LrnModeSet(socketHandle, 0)
        If retCode <> 0 Then
            MessageBox.Show("IR-Learn-OFF failed", "Error")
        End If

    End Sub

    ''' <summary>
    ''' Uses the receive timeout box, parsed as an Integer. The return code goes to its box, while
    ''' the message depends only on iLrnRet: 1 shows OK, and anything else shows Not OK.
    ''' </summary>
    Private Sub btnIsLearnOK_Click(sender As Object, e As RoutedEventArgs)

        Dim iLrnRet As UShort = 0
        Dim retCode As Integer = 0
        retCode = IR_MTCP_IsIRLearnOK(socketHandle, iLrnRet, Integer.Parse(txtRecvTout.Text))
        txtIsLrnOKRtn.Text = retCode.ToString()
        MessageBox.Show("Is IR-Learning OK? => " & If(iLrnRet = 1, "OK", "Not OK"), "Is IR learning OK?")

    End Sub

    ''' <summary>
    ''' Stores the learned signal as command SelectedIndex + 1 of the name combo. On success it
    ''' reruns the indicator check, so Rect1 shows the new data.
    ''' </summary>
    Private Sub btnGetIRCmdAfterLrn_Click(sender As Object, e As RoutedEventArgs)

        Dim cmdNo As Integer = Me.cboIrCmdNameArr.SelectedIndex
        Dim retCode As Integer = 0
        retCode = IR_MTCP_GetIRCmdAfterLearn(socketHandle, cmdNo + 1)
        If retCode = 0 Then
            cboIrCmdNameArr_DropDownClosed(sender, e)
            MessageBox.Show("Call IR_MTCP_GetIRCmdAfterLearn() OK.", "OK")
        Else
            MessageBox.Show("Error in calling IR_MTCP_GetIRCmdAfterLearn()", "Error")
        End If

    End Sub

#End Region

#Region "Run Learn Operations"

    ''' <summary>
    ''' Runs the command selected in the name combo on the channel value that IROutputChArr gives
    ''' for the first channel combo.
    ''' </summary>
    Private Sub btnRunCmd_Click(sender As Object, e As RoutedEventArgs)

        Dim retCode As Integer = 0
        retCode = IR_MTCP_RunCommand(socketHandle, cboIrCmdNameArr.SelectedIndex + 1, Me.IROutputChArr(cboIROutputCh.SelectedIndex))
        If retCode <> 0 Then
            MessageBox.Show("Error in calling IR_MTCP_RunCommand()", "Error")
        End If

    End Sub

    ''' <summary>
    ''' Clears the selected command's learned data in the library. The indicator is refreshed even
    ''' when the call returns an error.
    ''' </summary>
    Private Sub btnClearOneIRDataInLib_Click(sender As Object, e As RoutedEventArgs)

        Dim retValue As Integer = 0

        Dim moduleIndex As UShort = IRSearchModuleIndex.IR_712_MTCP
        Dim CmdNo As Integer = cboIrCmdNameArr.SelectedIndex

        retValue = IR_ClearOneIRLrnDataInAPI(CmdNo + 1, moduleIndex)
        If (retValue <> 0) Then
            MessageBox.Show("IR_ClearOneIRLrnDataInAPI() return error code = " & retValue.ToString, "IR_ClearOneIRLrnDataInAPI Error")
        End If
        cboIrCmdNameArr_DropDownClosed(sender, e)

    End Sub

    ''' <summary>
    ''' Reads the summary from the module over the socket rather than from the library buffer. It
    ''' copies the same 13-element layout into the shared copy and totals and shows the return code
    ''' and the dash-joined text. The "_G" boxes are not updated here.
    ''' </summary>
    Private Sub btnGetIRCmdSummary_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim moduleIndex As UShort = IRSearchModuleIndex.IR_712_MTCP
        Dim cmdDevSeq As UShort() = New UShort(12) {}
        Dim returnStr As String = String.Empty

        retVal = IR_MTCP_GetIRCmdSummary(socketHandle, moduleIndex, cmdDevSeq, cmdDevSeq.Length)
        For i As Integer = 0 To cmdDevSeq.Length - 1
            If (i = cmdDevSeq.Length - 1) Then
                returnStr = returnStr & cmdDevSeq(i).ToString
            Else
                returnStr = returnStr & cmdDevSeq(i).ToString & "-"
            End If
            '------save the history qty
            IrCmdSummaryArr(i) = cmdDevSeq(i)
        Next

        Me.txtGetIRCmdSummaryRtn.Text = retVal.ToString
        Me.txtGetIRCmdSummary.Text = returnStr
        IrDeviceTotalQty = cmdDevSeq(0)
        IrCmdCurrTotalCmd = cmdDevSeq(1)

    End Sub

    ''' <summary>
    ''' Asks for confirmation, and No returns without changes. Yes first runs the buffer-set
    ''' handler, which parses the editable boxes and may throw on bad input, then writes the library
    ''' summary to the module.
    ''' </summary>
    Private Sub btnSetIRCmdSummary_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = 0
        Dim moduleIndex As UShort = IRSearchModuleIndex.IR_712_MTCP
        Dim mbRet As MessageBoxResult
        mbRet = MessageBox.Show("Before pressing this button, press the ""btnSetIRCmdSummaryBuff"" button in advance in group Step 4 to update the IR cmd summary if necessary. " + vbCrLf +
                                "This button will write the IR command summary in the library buffer " + vbCrLf +
                                "to the flash memory of the IR module." + vbCrLf +
                                "Are you sure to proceed?" + vbCrLf,
                                "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning)
        If mbRet = MessageBoxResult.No Then
            Exit Sub
        End If

        btnSetIRCmdSummaryBuff_Click(sender, e)

        retVal = IR_MTCP_SetIRCmdSummary(socketHandle, moduleIndex)
        Me.txtSetIRCmdSummaryRtn.Text = retVal.ToString

    End Sub

    ''' <summary>
    ''' Runs the transfer on a separate thread so the click handler returns at once.
    ''' </summary>
    Private Sub btnDLOneIRDataToModule_Click(sender As Object, e As RoutedEventArgs)

        thDwLDIR = New Thread(AddressOf DownloadIRProcess)
        thDwLDIR.Start()

    End Sub

    ''' <summary>
    ''' Sends commands 1 to IrCmdCurrTotalCmd one at a time and stops at the first nonzero return.
    ''' Progress goes through Dispatcher.BeginInvoke because the text box belongs to the UI thread.
    ''' With a total of 6 the box ends at "6". With a total of 0 the loop is skipped, and the
    ''' success message reports 0.
    ''' </summary>
    Private Sub DownloadIRProcess()

        Dim retCode As Integer = 0

        For ii As Integer = 0 To IrCmdCurrTotalCmd - 1
            retCode = IR_MTCP_DLOneIRDataToModule(socketHandle, ii + 1)
            If (retCode <> 0) Then
                MessageBox.Show("Failed to download IR cmds", "Download Error")
                Exit Sub
            End If
            Dim cmdDone As Integer = ii + 1
            Me.Dispatcher.BeginInvoke(Sub()
                                          Update_txtIRCmdQtyCurr(cmdDone)
                                      End Sub)

            ' Pauses 50 ms after each command, so 6 commands add at least 300 ms.
            Thread.Sleep(50)
        Next
        MessageBox.Show("Download " & IrCmdCurrTotalCmd.ToString & " IR cmds to the IR modules successfully.", "Download OK")

    End Sub

    ''' <summary>
    ''' cmdDone is the 1-based number of the command just transferred, kept by each loop pass, so
    ''' the text shows that command even when the dispatcher runs later.
    ''' </summary>
    Private Sub Update_txtIRCmdQtyCurr(cmdDone As Integer)
        Me.txtIRCmdQtyCurr.Text = cmdDone.ToString
    End Sub

    ''' <summary>
    ''' Starts the load thread, which mirrors the download in the other direction.
    ''' </summary>
    Private Sub btnLDOneIRDataToAPI_Click(sender As Object, e As RoutedEventArgs)

        thLDIR = New Thread(AddressOf LoadIRProcess)
        thLDIR.Start()

    End Sub

    ''' <summary>
    ''' Loads commands 1 to IrCmdCurrTotalCmd into the library one at a time, with the same
    ''' stop-on-error, progress and pause rules as the download thread.
    ''' </summary>
    Private Sub LoadIRProcess()

        Dim retCode As Integer = 0

        For ii As Integer = 0 To IrCmdCurrTotalCmd - 1
            retCode = IR_MTCP_LDOneIRDataToAPI(socketHandle, ii + 1)
            If (retCode <> 0) Then
                MessageBox.Show("Failed to load IR cmds", "load Error")
                Exit Sub
            End If
            Dim cmdDone As Integer = ii + 1
            Me.Dispatcher.BeginInvoke(Sub()
                                          Update_txtIRCmdQtyCurr(cmdDone)
                                      End Sub)

            Thread.Sleep(50)
        Next
        MessageBox.Show("Load " & IrCmdCurrTotalCmd.ToString & " IR cmds back to the IR API library successfully.", "Load back OK")

    End Sub

    ''' <summary>
    ''' Takes the command number from the plain 1 to 512 list, not the name combo, and the channel
    ''' from the second channel combo through IROutputChArr.
    ''' </summary>
    Private Sub btnEmitIRCmd_Click(sender As Object, e As RoutedEventArgs)

        Dim retCode As Integer = IR_MTCP_EmitIrSignal(socketHandle, cboIRCmdNo.SelectedIndex + 1, IROutputChArr(cboIROutputCh2.SelectedIndex))

    End Sub


#End Region

#Region "IR Cmd Save to/Load from Binary File Operations"

    ''' <summary>
    ''' Saves to the path typed in the box and shows the return code. Any nonzero code also raises a
    ''' message.
    ''' </summary>
    Private Sub btnSaveIRCmdToFile_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = IR_SaveIRCmdsToFile(Me.txtFilePath_Save.Text)
        Me.txtSaveIRCmdToFileRtn.Text = retVal.ToString()
        If retVal <> 0 Then
            MessageBox.Show("Save failed.")
        End If

    End Sub

    ''' <summary>
    ''' Loads from the typed path, with the same return handling as Save.
    ''' </summary>
    Private Sub btnLoadIRCmdToFile_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = IR_LoadIRCmdsFromFile(Me.txtFilePath_Load.Text)
        Me.txtLoadIRCmdToFileRtn.Text = retVal.ToString()
        If retVal <> 0 Then
            MessageBox.Show("Load failed.")
        End If

    End Sub

#End Region

#Region "Basic Setting"

    ''' <summary>
    ''' The call takes no socket and returns the timeout value itself, which is shown in the box.
    ''' </summary>
    Private Sub btnGetMBRecvTOut_Click(sender As Object, e As RoutedEventArgs)

        Dim retVal As Integer = IR_MTCP_GetModbusRecvTimeout()
        Me.txtRecvTout1.Text = retVal.ToString

    End Sub

    Private Sub btnSetMBRecvTOut_Click(sender As Object, e As RoutedEventArgs)

        ' UShort.Parse throws on an empty, negative or over-65535 entry.
        IR_MTCP_SetModbusRecvTimeout(UShort.Parse(txtRecvTout1.Text))

    End Sub

#End Region

#Region "Other Operations"

    ''' <summary>
    ''' Recomputes the total and device qty boxes from the 11 per-device boxes. The IsNothing checks
    ''' let it run while some boxes are still unassigned.
    ''' </summary>
    Private Sub txtIRCmdQtyDevice1_TextChanged(sender As Object, e As TextChangedEventArgs)

        Dim cmdTotal As Integer = 0
        Dim cmdQty As Integer = 0
        Dim devQty As Integer = 0

        ' A failed parse, or a value outside Short's range, counts as 0. A negative value lowers
        ' the total but never raises the device qty.
        If IsNothing(txtIRCmdQtyDevice1) OrElse Not (Short.TryParse(txtIRCmdQtyDevice1.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 1

        If IsNothing(txtIRCmdQtyDevice2) OrElse Not (Short.TryParse(txtIRCmdQtyDevice2.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 2

        If IsNothing(txtIRCmdQtyDevice3) OrElse Not (Short.TryParse(txtIRCmdQtyDevice3.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 3

        If IsNothing(txtIRCmdQtyDevice4) OrElse Not (Short.TryParse(txtIRCmdQtyDevice4.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 4

        If IsNothing(txtIRCmdQtyDevice5) OrElse Not (Short.TryParse(txtIRCmdQtyDevice5.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 5

        If IsNothing(txtIRCmdQtyDevice6) OrElse Not (Short.TryParse(txtIRCmdQtyDevice6.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 6

        If IsNothing(txtIRCmdQtyDevice7) OrElse Not (Short.TryParse(txtIRCmdQtyDevice7.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 7

        If IsNothing(txtIRCmdQtyDevice8) OrElse Not (Short.TryParse(txtIRCmdQtyDevice8.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 8

        If IsNothing(txtIRCmdQtyDevice9) OrElse Not (Short.TryParse(txtIRCmdQtyDevice9.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 9

        If IsNothing(txtIRCmdQtyDevice10) OrElse Not (Short.TryParse(txtIRCmdQtyDevice10.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 10

        If IsNothing(txtIRCmdQtyDevice11) OrElse Not (Short.TryParse(txtIRCmdQtyDevice11.Text, cmdQty)) Then
            cmdQty = 0
        End If
        cmdTotal = cmdTotal + cmdQty
        If cmdQty > 0 Then devQty = 11

        ' The total is the plain sum, and the device qty is the last box above zero. Counts 1,
        ' 2, 3 give a total of 6 and 3 devices. The summary is positional, so counts 2, 0, 3 also
        ' give 3 devices, and loops that stop at the device qty read the third count.
        Me.txtIRCmdQtyTotal.Text = cmdTotal.ToString
        Me.txtDeviceQty.Text = devQty.ToString
    End Sub

    ''' <summary>
    ''' Selects the first command of the chosen device by summing the counts of earlier devices.
    ''' Choosing device 3 with counts 1, 2, 3 gives 1 + 2 = 3, which is item "4_". A device with
    ''' zero commands lands on the next device's first command.
    ''' </summary>
    Private Sub cboDeviceName_DropDownClosed(sender As Object, e As EventArgs)

        Dim cbox As ComboBox = CType(sender, ComboBox)
        Dim cmdTotalQty As Integer = 0
        For i = 0 To cbox.SelectedIndex - 1
            cmdTotalQty = cmdTotalQty + IrCmdSummaryArr(i + 2)
        Next
        cboIrCmdNameArr.SelectedIndex = cmdTotalQty

    End Sub

    ''' <summary>
    ''' A result of 1 paints Rect1 red, and any other value paints it white. The learn and clear
    ''' handlers call this handler directly to refresh the indicator.
    ''' </summary>
    Private Sub cboIrCmdNameArr_DropDownClosed(sender As Object, e As EventArgs)

        Dim rval As Integer = 0
        rval = IR_ChkIrDataExistInBuffer(cboIrCmdNameArr.SelectedIndex + 1)
        If rval = 1 Then
            Rect1.Fill = New SolidColorBrush(Colors.Red)
        Else
            Rect1.Fill = New SolidColorBrush(Colors.White)
        End If

    End Sub


    ''' <summary>
    ''' Applies the same check whenever the selection changes, including programmatic changes from
    ''' load, refresh and device selection. After the list is cleared, SelectedIndex is -1, so
    ''' command 0 is checked.
    ''' </summary>
    Private Sub cboIrCmdNameArr_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim rval As Integer = 0
        rval = IR_ChkIrDataExistInBuffer(cboIrCmdNameArr.SelectedIndex + 1)
        If rval = 1 Then
            Rect1.Fill = New SolidColorBrush(Colors.Red)
        Else
            Rect1.Fill = New SolidColorBrush(Colors.White)
        End If

    End Sub

#End Region

End Class
