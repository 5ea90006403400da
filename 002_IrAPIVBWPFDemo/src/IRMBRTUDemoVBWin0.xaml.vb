' Drives an IR module over a serial port from a WPF window, through shared IR_API_Class calls,
' with one handler per button or combo event. Window_Loaded fills the combos and seeds the
' library's command summary and name buffers with three devices and six commands. The open-port
' handler stores the port number and ID in _comPortNo and _mbID, and the module calls that follow
' address the module through those two fields. A 13-entry summary holds the device count at index
' 0, the total command count at 1 and per-device counts at 2 to 12. It is mirrored in
' IrCmdSummaryArr, IrDeviceTotalQty and IrCmdCurrTotalCmd, which the name refresh, device
' selection and both worker loops read. Command numbers are 1-based and run contiguously device
' after device, so a combo index plus one is the number sent.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


Partial Public Class IRMBRTUDemoVBWin0

    ''' <summary>
    ''' Port number used by the module calls; it changes only in btnOpenCOM_Click, so until then it
    ''' keeps 6 even though the port combo starts on COM5.
    ''' </summary>
    Private _comPortNo As Byte = 6
    Private _baudRate As UInteger = 115200
    ''' <summary>
    ''' Baud, parity and stop-bit fields hold IR_API_Class.FRAME enum values; both the open handler
    ''' and the set-settings handler overwrite them.
    ''' </summary>
    Private _baudRateIndex As Byte = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200
    Private _databits As Byte = 8
    Private _parity As Byte = IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE
    Private _stopbitsIndex As Byte = 0
    ''' <summary>
    ''' ID that the module calls address; it is set from the ID combo when opening or checking, and
    ''' replaced by the new ID after a successful settings write.
    ''' </summary>
    Private _mbID As Byte = 1

    ''' <summary>
    ''' Channel bit masks indexed by cboIROutputCh: entries 0 to 5 are channels 1 to 6 (1, 2, 4, 8,
    ''' 16, 32), and entry 6 is 63, the sum of all six bits, for the "1+2+3+4+5+6" item.
    ''' </summary>
    Private IROutputChArr() As Byte = {1, 2, 4, 8, 16, 32, 63}
    ''' <summary>
    ''' Eleven slots, one per device entry in the summary; only three get names, and the rest list
    ''' as "4_", "5_" and so on, because concatenating Nothing gives an empty string.
    ''' </summary>
    Private deviceNameArr(10) As String
    ''' <summary>
    ''' 512 slots, so slot n-1 names command number n, matching the 1 to 512 command combos.
    ''' </summary>
    Private cmdNameArr(511) As String
    Private irCmdQtyInDevice() As Integer = {1, 2, 3}
    Private IrDeviceTotalQty As Integer = 3
    Private IrCmdCurrTotalCmd As Integer = 6
    ''' <summary>
    ''' Local copy of the 13-entry summary: 0 = device count, 1 = total commands, 2 to 12 = commands
    ''' for devices 1 to 11; filled by Window_Loaded and by each summary get or set.
    ''' </summary>
    Private IrCmdSummaryArr(12) As Integer

    ''' <summary>
    ''' Worker threads for the download and load loops; each click starts a new thread and replaces
    ''' the reference.
    ''' </summary>
    Private thDwLDIR As System.Threading.Thread
    Private thLDIR As System.Threading.Thread


    ''' <summary>
    ''' Fills every combo with fixed choices, then seeds the library's summary and name buffers with
    ''' a three-device, six-command sample, so the rest of the window has data before anything is
    ''' read from the module.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim i As Integer
        Dim ret As Integer
        Dim moduleIndex As UShort
        Dim irCmdQtyArr() As UShort
        Dim devNameArr() As Byte
        ' This local shadows the cmdNameArr field, so the field is reached through Me.cmdNameArr
        ' below.
        Dim cmdNameArr() As Byte


        Me.Height = 600

        ' Step2
        cboCOMPort.Items.Clear()

        ' COM1 to COM32: combo index i stands for port i + 1, which is how the handlers convert
        ' the selection.
        For i = 0 To 31
            cboCOMPort.Items.Add("COM" & (i + 1).ToString)
        Next

        cboCOMPort.SelectedIndex = 4


        cboBaudRate.Items.Clear()
        ' Order matters: indices 0 to 4 mean 9600 to 115200 in both baud combos, and the Select
        ' Case blocks in the open, get and set handlers map by index.
        cboBaudRate.Items.Add("9600")
        cboBaudRate.Items.Add("19200")
        cboBaudRate.Items.Add("38400")
        cboBaudRate.Items.Add("57600")
        cboBaudRate.Items.Add("115200")
        cboBaudRate.SelectedIndex = 4


        'Step3
        cboBaudRate_GS.Items.Add("9600")
        cboBaudRate_GS.Items.Add("19200")
        cboBaudRate_GS.Items.Add("38400")
        cboBaudRate_GS.Items.Add("57600")
        cboBaudRate_GS.Items.Add("115200")
        cboBaudRate_GS.SelectedIndex = 4


        cboDataBits.Items.Clear()
        cboDataBits.Items.Add("8")
        cboDataBits.SelectedIndex = 0
        cboDataBits_GS.Items.Clear()
        cboDataBits_GS.Items.Add("8")
        cboDataBits_GS.SelectedIndex = 0

        cboParity.Items.Clear()
        cboParity.Items.Add("None")
        cboParity.Items.Add("Odd")
        cboParity.Items.Add("Even")
        cboParity.SelectedIndex = 0
        cboParity_GS.Items.Clear()
        cboParity_GS.Items.Add("None")
        cboParity_GS.Items.Add("Odd")
        cboParity_GS.Items.Add("Even")
        cboParity_GS.SelectedIndex = 0

        cboStopBits.Items.Clear()
        cboStopBits.Items.Add("1")
        cboStopBits.Items.Add("2")
        cboStopBits.SelectedIndex = 0
        cboStopBits_GS.Items.Clear()
        cboStopBits_GS.Items.Add("1")
        cboStopBits_GS.Items.Add("2")
        cboStopBits_GS.SelectedIndex = 0


        cboMBNetID2.Items.Clear()

        cboMBNetID2_GS.Items.Clear()

        ' IDs 1 to 247, so an ID is its combo index plus one; the get-settings handler relies on
        ' this when it selects ucNetID - 1.
        For i = 1 To 247
            cboMBNetID2.Items.Add(i.ToString)
            cboMBNetID2_GS.Items.Add(i.ToString)
        Next
        cboMBNetID2.SelectedIndex = 0
        cboMBNetID2_GS.SelectedIndex = 0

        'Step4
        cboIRCmdNo.Items.Clear()
        cboIRCmdNo2.Items.Clear()

        ' Command numbers 1 to 512, each at index number minus one.
        For i = 1 To 512
            cboIRCmdNo.Items.Add(i.ToString)
            cboIRCmdNo2.Items.Add(i.ToString)
        Next

        cboIRCmdNo.SelectedIndex = 0
        cboIRCmdNo2.SelectedIndex = 0

        cboIROutputCh.Items.Clear()
        For i = 1 To 6
            cboIROutputCh.Items.Add(i.ToString)
        Next
        ' The seventh item pairs with IROutputChArr(6), which is 63.
        cboIROutputCh.Items.Add("1+2+3+4+5+6")
        cboIROutputCh.SelectedIndex = 0


        cboIROutputCh2.Items.Clear()
        cboIROutputCh2.Items.Add("1")
        cboIROutputCh2.Items.Add("2")
        cboIROutputCh2.Items.Add("1 + 2")
        cboIROutputCh2.SelectedIndex = 0


        ' Setup Device Names
        deviceNameArr(0) = "TV"
        deviceNameArr(1) = "Audio"
        deviceNameArr(2) = "A/C"

        cboDeviceName.Items.Clear()
        ' Lists all eleven slots, named or not, each prefixed with its 1-based device number.
        For i = 0 To deviceNameArr.Length - 1
            cboDeviceName.Items.Add((i + 1).ToString & "_" & deviceNameArr(i))
        Next
        cboDeviceName.SelectedIndex = 0

        ' Setup IR command names
        Me.cmdNameArr(0) = "Power Toggle"
        Me.cmdNameArr(1) = "Vol+"
        Me.cmdNameArr(2) = "Vol-"
        Me.cmdNameArr(3) = "Power Toggle"
        Me.cmdNameArr(4) = "Temperature+"
        Me.cmdNameArr(5) = "Wind Direction"


        cboIrCmdNameArr.Items.Clear()
        ' Lists all 512 slots; commands 7 to 512 appear with an empty name.
        For i = 0 To Me.cmdNameArr.Length - 1
            cboIrCmdNameArr.Items.Add((i + 1).ToString & "_" & Me.cmdNameArr(i))
        Next
        cboIrCmdNameArr.SelectedIndex = 0

        ret = 0
        moduleIndex = 1
        ' 3 devices: 6 ir commands; Device1: 1 command, Device2: 2 commands, Device3: 3 commands
        ReDim irCmdQtyArr(12)   ' (0 to 12)
        ' Worked layout: 3 devices, 6 commands and device counts 1, 2, 3. Device 1 owns command 1,
        ' device 2 commands 2 and 3, and device 3 commands 4 to 6; entries 5 to 12 stay 0.
        irCmdQtyArr(0) = 3
        irCmdQtyArr(1) = 6
        irCmdQtyArr(2) = 1
        irCmdQtyArr(3) = 2
        irCmdQtyArr(4) = 3

        ' The local copy must match what is sent to the library, because
        ' cboDeviceName_DropDownClosed and the name refresh compute command offsets from it.
        IrCmdSummaryArr(0) = irCmdQtyArr(0)
        IrCmdSummaryArr(1) = irCmdQtyArr(1)
        IrCmdSummaryArr(2) = irCmdQtyArr(2)
        IrCmdSummaryArr(3) = irCmdQtyArr(3)
        IrCmdSummaryArr(4) = irCmdQtyArr(4)


        ' The length passed is 13, the full summary including the empty device entries.
        ret = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, irCmdQtyArr, CType(irCmdQtyArr.Length, UShort))


        ' Then, set the device and IR cmd names according to the IR cmd quantity
        ReDim devNameArr(99)
        ReDim cmdNameArr(99)
        ' One Case per seeded device, three in all. The command number is the counts of earlier
        ' devices plus j plus one; for device 3, j = 0 gives 1 + 2 + 0 + 1 = 4, which takes name
        ' slot 3, "Power Toggle".
        For i = 0 To irCmdQtyArr(0) - 1
            Select Case i
                Case 0
                    For j As Integer = 0 To irCmdQtyArr(2) - 1
                        ' GetBytes replaces the 100-byte arrays made by ReDim, so the lengths
                        ' passed are the exact UTF-8 byte counts of each name.
                        devNameArr = Encoding.UTF8.GetBytes(deviceNameArr(i))
                        cmdNameArr = Encoding.UTF8.GetBytes(Me.cmdNameArr(j))
                        ret = IR_API_Class.IR_SetIrDevCmdNameInBuffer(CType(j + 1, UShort), devNameArr, CType(devNameArr.Length, UShort), cmdNameArr, CType(cmdNameArr.Length, UShort))
                    Next
                Case 1
                    For j = 0 To irCmdQtyArr(3) - 1
                        devNameArr = Encoding.UTF8.GetBytes(deviceNameArr(i))
                        cmdNameArr = Encoding.UTF8.GetBytes(Me.cmdNameArr(j + irCmdQtyArr(2)))
                        ret = IR_API_Class.IR_SetIrDevCmdNameInBuffer(CType(j + irCmdQtyArr(2) + 1, UShort), devNameArr, CType(devNameArr.Length, UShort), cmdNameArr, CType(cmdNameArr.Length, UShort))
                    Next
                Case 2
                    For j = 0 To irCmdQtyArr(4) - 1
                        devNameArr = Encoding.UTF8.GetBytes(deviceNameArr(i))
                        cmdNameArr = Encoding.UTF8.GetBytes(Me.cmdNameArr(j + irCmdQtyArr(2) + irCmdQtyArr(3)))
                        ret = IR_API_Class.IR_SetIrDevCmdNameInBuffer(CType(j + irCmdQtyArr(2) + irCmdQtyArr(3) + 1, UShort), devNameArr, CType(devNameArr.Length, UShort), cmdNameArr, CType(cmdNameArr.Length, UShort))
                    Next
            End Select
        Next


        'Step5
        Rect1.Fill = New SolidColorBrush(Colors.White)


        ' These match the seeded summary; editing a per-device box recomputes both through
        ' txtIRCmdQtyDevice1_TextChanged.
        txtIRCmdQtyTotal.Text = "6"
        txtDeviceQty.Text = "3"
    End Sub


    ''' <summary>
    ''' Splits the 32-bit version into four bytes, from high to low; for example, &amp;H01020304
    ''' shows as 1.2.3.4.
    ''' </summary>
    Private Sub btnGetAPIVer_Click(sender As Object, e As RoutedEventArgs)
        Dim ver As UInteger
        Dim main0 As String
        Dim main1 As String
        Dim sub1 As String
        Dim sub2 As String

        ver = IR_API_Class.IR_GetAPIVersion()
        main0 = ((ver >> 24) And &HFF).ToString
        main1 = ((ver >> 16) And &HFF).ToString
        sub1 = ((ver >> 8) And &HFF).ToString
        sub2 = ((ver) And &HFF).ToString

        txtAPIVer.Text = main0 & "." & main1 & "." & sub1 & "." & sub2
    End Sub

    ''' <summary>
    ''' The upper 16 bits hold the year, and the next two bytes hold the month and day, shown as
    ''' year-month-day without zero padding.
    ''' </summary>
    Private Sub btnGetAPIDate_Click(sender As Object, e As RoutedEventArgs)
        Dim dt As UInteger
        Dim year0 As String
        Dim month As String
        Dim day As String

        dt = IR_API_Class.IR_GetAPIDate()
        year0 = (dt >> 16).ToString
        month = ((dt >> 8) And &HFF).ToString
        day = (dt And &HFF).ToString

        txtAPIDate.Text = year0 & "-" & month & "-" & day
    End Sub

    ''' <summary>
    ''' Checks the port chosen in the combo, not _comPortNo, so it can run before opening; only a
    ''' return of 1 counts as available.
    ''' </summary>
    Private Sub btnGetComPortStatus_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ret = IR_API_Class.IR_GetComPortStatus(CType(cboCOMPort.SelectedIndex + 1, Byte))
        If ret = 1 Then
            txtGetComPortStatus.Text = "Available"
        Else
            txtGetComPortStatus.Text = "Error"
        End If
    End Sub

    ''' <summary>
    ''' Copies the line settings from the combos into the fields, opens the port and stores the ID
    ''' for later calls. A return above 0 is an error and leaves the open button enabled; 0 or less
    ''' disables it until close.
    ''' </summary>
    Private Sub btnOpenCOM_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        If cboCOMPort.SelectedIndex < 0 Then
            MessageBox.Show("No COM Port")
            Exit Sub
        Else
            _comPortNo = CType(cboCOMPort.SelectedIndex + 1, Byte)
        End If


        ' An unknown index falls back to 115200 here, and to no parity and one stop bit below, the
        ' same defaults the fields start with.
        Select Case cboBaudRate.SelectedIndex
            Case 0
                _baudRate = 9600
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_9600
            Case 1
                _baudRate = 19200
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_19200
            Case 2
                _baudRate = 38400
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_38400
            Case 3
                _baudRate = 57600
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_57600
            Case 4
                _baudRate = 115200
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200
            Case Else
                _baudRate = 115200
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200
        End Select


        ' Only 8 data bits are offered, so every index gives 8.
        Select Case cboDataBits.SelectedIndex
            Case 0
                _databits = 8
            Case Else
                _databits = 8
        End Select

        Select Case cboParity.SelectedIndex
            Case 0
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE
            Case 1
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_ODD
            Case 2
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_EVEN
            Case Else
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE
        End Select

        Select Case cboStopBits.SelectedIndex
            Case 0
                _stopbitsIndex = IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1
            Case 1
                _stopbitsIndex = IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_2
            Case Else
                _stopbitsIndex = IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1
        End Select

        ' Byte.Parse throws if the combo text is not a number from 0 to 255.
        _mbID = Byte.Parse(cboMBNetID2.Text)

        ' The open call receives _baudRateIndex, not _baudRate.
        ret = IR_API_Class.IR_OpenCom(_comPortNo, _baudRateIndex, _databits, _parity, _stopbitsIndex)
        txtOpenCOMRtn.Text = ret.ToString


        If ret > 0 Then
            MessageBox.Show("Open COM error. Error code = " & ret.ToString, "Error")
            btnOpenCOM.IsEnabled = True
        Else
            btnOpenCOM.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Re-enables opening whatever the close call returns.
    ''' </summary>
    Private Sub btnCloseCOM_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ret = IR_API_Class.IR_CloseCom(_comPortNo)
        txtCloseCOMRtn.Text = ret.ToString

        btnOpenCOM.IsEnabled = True
    End Sub

    ''' <summary>
    ''' moduleIndex starts at 0 and is read back after the call; values 1 and 17 map to two model
    ''' strings, and any other value blanks the box.
    ''' </summary>
    Private Sub btnChkModuleName_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim moduleIndex As UShort

        moduleIndex = 0
        _mbID = Byte.Parse(cboMBNetID2.Text)

        ret = IR_API_Class.IR_ChkModuleName(_comPortNo, _mbID, moduleIndex)
        txtOpenComChkRtn.Text = ret.ToString
        If moduleIndex = 1 Then
            txtModuleIndex.Text = "IR-210"
        ElseIf moduleIndex = 17 Then
            txtModuleIndex.Text = "IR-712A"
        Else
            txtModuleIndex.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Reads the module's settings and mirrors them onto the _GS controls, reversing the index
    ''' mappings of the open handler; values outside the known set fall back to the defaults.
    ''' Controls change only when the call returns 0.
    ''' </summary>
    Private Sub btnMRTUGetBasicSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim stBaseSetParams As IR_API_Class.BasicSetParams

        ret = 0

        ret = IR_API_Class.IR_GetBasicSetting(_comPortNo, _mbID, stBaseSetParams)
        txtGetBasicSet.Text = ret.ToString
        If ret = 0 Then
            Select Case stBaseSetParams.ucBaudrateIndex
                Case IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_9600
                    cboBaudRate_GS.SelectedIndex = 0
                Case IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_19200
                    cboBaudRate_GS.SelectedIndex = 1
                Case IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_38400
                    cboBaudRate_GS.SelectedIndex = 2
                Case IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_57600
                    cboBaudRate_GS.SelectedIndex = 3
                Case IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200
                    cboBaudRate_GS.SelectedIndex = 4
                Case Else
                    cboBaudRate_GS.SelectedIndex = 4
            End Select

            Select Case stBaseSetParams.ucData
                Case 8
                    cboDataBits_GS.SelectedIndex = 0
                Case Else
                    cboDataBits_GS.SelectedIndex = 0
            End Select

            Select Case stBaseSetParams.ucParity
                Case IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE
                    cboParity_GS.SelectedIndex = 0
                Case IR_API_Class.FRAME.PARITY_DEF.PARITY_ODD
                    cboParity_GS.SelectedIndex = 1
                Case IR_API_Class.FRAME.PARITY_DEF.PARITY_EVEN
                    cboParity_GS.SelectedIndex = 2
                Case Else
                    cboParity_GS.SelectedIndex = 0
            End Select

            Select Case stBaseSetParams.ucStop
                Case IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1
                    cboStopBits_GS.SelectedIndex = 0
                Case IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_2
                    cboStopBits_GS.SelectedIndex = 1
                Case Else
                    cboStopBits_GS.SelectedIndex = 0
            End Select

            ' ID n sits at combo index n - 1, because the ID combo lists 1 to 247.
            cboMBNetID2_GS.SelectedIndex = stBaseSetParams.ucNetID - 1
            txtMBRespDelayTime.Text = stBaseSetParams.usMBRespDlyT.ToString
            txtGapTime.Text = stBaseSetParams.usGapTime.ToString


            MessageBox.Show("Get Basic Settings OK", "OK")
        Else
            MessageBox.Show("Error in IR_GetBasicSetting()", "Fail")
        End If

    End Sub

    ''' <summary>
    ''' Builds a settings record from the _GS controls and sends it to the module at the ID chosen
    ''' in cboMBNetID2, the ID it answers to now; ucNetID carries the new ID.
    ''' </summary>
    Private Sub btnMRTUSetBasicSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim stBaseSetParams As IR_API_Class.BasicSetParams

        ret = 0

        ' These assignments also overwrite the shared line-setting fields, which keep the new
        ' values until the next open recomputes them.
        Select Case cboBaudRate_GS.SelectedIndex
            Case 0
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_9600
            Case 1
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_19200
            Case 2
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_38400
            Case 3
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_57600
            Case 4
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200
            Case Else
                _baudRateIndex = IR_API_Class.FRAME.BAUDRATE_INDEX.BRATE_115200
        End Select


        Select Case cboDataBits_GS.SelectedIndex
            Case 0
                _databits = 8
            Case Else
                _databits = 8
        End Select

        Select Case cboParity_GS.SelectedIndex
            Case 0
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE
            Case 1
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_ODD
            Case 2
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_EVEN
            Case Else
                _parity = IR_API_Class.FRAME.PARITY_DEF.PARITY_NONE
        End Select

        Select Case cboStopBits_GS.SelectedIndex
            Case 0
                _stopbitsIndex = IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1
            Case 1
                _stopbitsIndex = IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_2
            Case Else
                _stopbitsIndex = IR_API_Class.FRAME.STOPBITS_INDEX.STOPBITS_1
        End Select

        Dim newID As Byte = Byte.Parse(cboMBNetID2_GS.Text)

        With stBaseSetParams
            .ucBaudrateIndex = _baudRateIndex
            .ucData = _databits
            .ucParity = _parity
            .ucStop = _stopbitsIndex
            ' UShort.Parse throws on empty or non-numeric text, or on values outside 0 to 65535,
            ' before anything is sent.
            .usGapTime = UShort.Parse(txtGapTime.Text)
            .ucNetID = newID
            .usMBRespDlyT = UShort.Parse(txtMBRespDelayTime.Text)
        End With

        ret = IR_API_Class.IR_SetBasicSetting(_comPortNo, (CType(cboMBNetID2.SelectedIndex + 1, Byte)), stBaseSetParams)
        txtSetBasicSet.Text = ret.ToString

        ' Success adopts the new ID at once, but the port stays open with the old line settings,
        ' hence the prompt to reopen.
        If ret = 0 Then
            _mbID = newID
            MessageBox.Show("Set OK!" & vbCrLf & "Please close COM, select new settings, " & vbCrLf & " and open COM in new Settings!!!", "OK")
        Else
            MessageBox.Show("Set error", "Error")
        End If
    End Sub

    ''' <summary>
    ''' Only resets the _GS controls; nothing reaches the module until the set button is pressed.
    ''' </summary>
    Private Sub txtBasicSettingDefault_Click(sender As Object, e As RoutedEventArgs)
        cboBaudRate_GS.SelectedIndex = 4
        cboParity_GS.SelectedIndex = 0
        cboDataBits_GS.SelectedIndex = 0
        cboStopBits_GS.SelectedIndex = 0
        cboMBNetID2_GS.SelectedIndex = 0
        txtMBRespDelayTime.Text = "3"
        txtGapTime.Text = "80"
    End Sub

    Private Sub btnResetModule_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ret = 0

        ' Passes only the port, with no ID.
        ret = IR_API_Class.IR_ResetIRModule(_comPortNo)

        ' Only codes 2, 38 and 39 are mapped; any other return leaves the previous text in place.
        Select Case ret
            Case 2
                txtResetModuleRtn.Text = "Reset communication settings to default temporarily."
            Case 38
                txtResetModuleRtn.Text = "COM Error."
            Case 39
                txtResetModuleRtn.Text = "Reset Failed."
        End Select

    End Sub


    ''' <summary>
    ''' Reads the library's 13-entry summary, copies it into IrCmdSummaryArr and the two total
    ''' fields, and shows it in the _G boxes. The message joins all entries with dashes; for the
    ''' seeded data it reads 3-6-1-2-3-0-0-0-0-0-0-0-0.
    ''' </summary>
    Private Sub btnGetIRCmdSummaryBuff_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim moduleIndex As UShort
        Dim irCmdQtyArr() As UShort
        Dim Msg As String
        Dim i As Integer


        ret = 0
        moduleIndex = 1
        ReDim irCmdQtyArr(12)   ' (0 to 12)

        Msg = String.Empty
        ret = IR_API_Class.IR_GetIRCmdSummaryBuffer(moduleIndex, irCmdQtyArr, CType(irCmdQtyArr.Length, UShort))

        For i = 0 To irCmdQtyArr.Length - 1
            If i = (irCmdQtyArr.Length - 1) Then
                Msg = Msg & irCmdQtyArr(i).ToString
            Else
                Msg = Msg & irCmdQtyArr(i).ToString & "-"
            End If

            IrCmdSummaryArr(i) = irCmdQtyArr(i)

        Next

        txtDeviceQty_G.Text = irCmdQtyArr(0).ToString
        ' These fields set the loop counts for the download and load workers.
        IrDeviceTotalQty = irCmdQtyArr(0)
        txtIRCmdQtyTotal_G.Text = irCmdQtyArr(1).ToString
        IrCmdCurrTotalCmd = irCmdQtyArr(1)
        txtIRCmdQtyDevice1_G.Text = irCmdQtyArr(2).ToString
        txtIRCmdQtyDevice2_G.Text = irCmdQtyArr(3).ToString
        txtIRCmdQtyDevice3_G.Text = irCmdQtyArr(4).ToString
        txtIRCmdQtyDevice4_G.Text = irCmdQtyArr(5).ToString
        txtIRCmdQtyDevice5_G.Text = irCmdQtyArr(6).ToString
        txtIRCmdQtyDevice6_G.Text = irCmdQtyArr(7).ToString
        txtIRCmdQtyDevice7_G.Text = irCmdQtyArr(8).ToString
        txtIRCmdQtyDevice8_G.Text = irCmdQtyArr(9).ToString
        txtIRCmdQtyDevice9_G.Text = irCmdQtyArr(10).ToString
        txtIRCmdQtyDevice10_G.Text = irCmdQtyArr(11).ToString
        txtIRCmdQtyDevice11_G.Text = irCmdQtyArr(12).ToString

        MessageBox.Show(Msg, "Get dataArr")
    End Sub

    ''' <summary>
    ''' Parses the 13 edit boxes into a summary, sends it to the library buffer and updates the
    ''' local copies. Every box must hold a number in UShort range, or Parse throws before the
    ''' buffer is touched.
    ''' </summary>
    Private Sub btnSetIRCmdSummaryBuff_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim moduleIndex As UShort
        Dim irCmdQtyArr() As UShort
        Dim strData As String
        Dim i As Integer


        ret = 0
        moduleIndex = 1
        ReDim irCmdQtyArr(12)   ' (0 to 12)

        strData = String.Empty

        irCmdQtyArr(0) = UShort.Parse(txtDeviceQty.Text)
        IrDeviceTotalQty = irCmdQtyArr(0)
        irCmdQtyArr(1) = UShort.Parse(txtIRCmdQtyTotal.Text)
        IrCmdCurrTotalCmd = irCmdQtyArr(1)
        irCmdQtyArr(2) = UShort.Parse(txtIRCmdQtyDevice1.Text)
        irCmdQtyArr(3) = UShort.Parse(txtIRCmdQtyDevice2.Text)
        irCmdQtyArr(4) = UShort.Parse(txtIRCmdQtyDevice3.Text)
        irCmdQtyArr(5) = UShort.Parse(txtIRCmdQtyDevice4.Text)
        irCmdQtyArr(6) = UShort.Parse(txtIRCmdQtyDevice5.Text)
        irCmdQtyArr(7) = UShort.Parse(txtIRCmdQtyDevice6.Text)
        irCmdQtyArr(8) = UShort.Parse(txtIRCmdQtyDevice7.Text)
        irCmdQtyArr(9) = UShort.Parse(txtIRCmdQtyDevice8.Text)
        irCmdQtyArr(10) = UShort.Parse(txtIRCmdQtyDevice9.Text)
        irCmdQtyArr(11) = UShort.Parse(txtIRCmdQtyDevice10.Text)
        irCmdQtyArr(12) = UShort.Parse(txtIRCmdQtyDevice11.Text)

        ret = IR_API_Class.IR_SetIRCmdSummaryBuffer(moduleIndex, irCmdQtyArr, CType(irCmdQtyArr.Length, UShort))


        For i = 0 To irCmdQtyArr.Length - 1
            ' X4 prints each entry as four hex digits, so 6 shows as 0006.
            strData = strData & irCmdQtyArr(i).ToString("X4") & " "
            IrCmdSummaryArr(i) = irCmdQtyArr(i)
        Next

        MessageBox.Show(strData, "Set IR Cmd Summary to the library buffer.")
    End Sub

    ''' <summary>
    ''' Fetches the names for the command chosen in cboIRCmdNo2 into 100-byte buffers; the call
    ''' reports the byte counts used, and only that many bytes are decoded, so leftover zero bytes
    ''' are not shown.
    ''' </summary>
    Private Sub btnGetIrDevCmdNameInBuffer_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim ucDevNameLen As UShort
        Dim ucCmdNameLen As UShort
        Dim devNameArr() As Byte
        Dim cmdNameArr() As Byte

        ret = 0
        ReDim devNameArr(99)
        ReDim cmdNameArr(99)
        ucDevNameLen = 0
        ucCmdNameLen = 0

        ret = IR_API_Class.IR_GetIrDevCmdNameInBuffer(cboIRCmdNo2.SelectedIndex + 1, devNameArr, CType(devNameArr.Length, UShort), ucDevNameLen, cmdNameArr, CType(cmdNameArr.Length, UShort), ucCmdNameLen)

        txtIRDevNameGet.Text = System.Text.Encoding.UTF8.GetString(devNameArr, 0, CType(ucDevNameLen, Integer))
        txtIRCmdNameGet.Text = System.Text.Encoding.UTF8.GetString(cmdNameArr, 0, CType(ucCmdNameLen, Integer))

    End Sub

    ''' <summary>
    ''' Encodes both boxes as UTF-8 and stores them under the command chosen in cboIRCmdNo2; the
    ''' lengths are byte counts, which exceed character counts for non-ASCII text.
    ''' </summary>
    Private Sub btnSetIrDevCmdNameInBuffer_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim devNameArr() As Byte
        Dim cmdNameArr() As Byte


        ret = 0
        devNameArr = System.Text.Encoding.UTF8.GetBytes(txtIRDevNameSet.Text)
        cmdNameArr = System.Text.Encoding.UTF8.GetBytes(txtIRCmdNameSet.Text)

        ret = IR_API_Class.IR_SetIrDevCmdNameInBuffer(cboIRCmdNo2.SelectedIndex + 1, devNameArr, CType(devNameArr.Length, UShort), cmdNameArr, CType(cmdNameArr.Length, UShort))

    End Sub


    ''' <summary>
    ''' Recomputes the total and device-count boxes from the eleven per-device boxes. A box that is
    ''' Nothing, or whose text is not a 16-bit integer, counts as 0. Example: boxes 1, 0, 3 and the
    ''' rest 0 give a total of 4 and a device count of 3. Negative entries parse and lower the total
    ''' but never raise the device count.
    ''' </summary>
    Private Sub txtIRCmdQtyDevice1_TextChanged(sender As Object, e As TextChangedEventArgs)

        Dim QtyTotal As Integer
        Dim Qty As Integer
        Dim devQty As Integer
        Dim flag As Boolean

        QtyTotal = 0
        Qty = 0
        devQty = 0

        If txtIRCmdQtyDevice1 Is Nothing Then
            Qty = 0
        Else
            ' flag starts False, so when this first box is Nothing, the check below still forces
            ' 0.
            flag = Int16.TryParse(txtIRCmdQtyDevice1.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        ' The summary is positional, so the device count is the last box above zero, and a zero
        ' box in the middle still counts as a device.
        If Qty > 0 Then devQty = 1


        If txtIRCmdQtyDevice2 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice2.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 2

        If txtIRCmdQtyDevice3 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice3.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 3

        If txtIRCmdQtyDevice4 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice4.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 4

        If txtIRCmdQtyDevice5 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice5.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 5

        If txtIRCmdQtyDevice6 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice6.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 6

        If txtIRCmdQtyDevice7 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice7.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 7

        If txtIRCmdQtyDevice8 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice8.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 8

        If txtIRCmdQtyDevice9 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice9.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 9

        If txtIRCmdQtyDevice10 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice10.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 10

        If txtIRCmdQtyDevice11 Is Nothing Then
            Qty = 0
        Else
            flag = Int16.TryParse(txtIRCmdQtyDevice11.Text, Qty)
        End If

        If flag = False Then
            Qty = 0
        End If

        QtyTotal = QtyTotal + Qty
        If Qty > 0 Then devQty = 11

        txtIRCmdQtyTotal.Text = QtyTotal.ToString
        txtDeviceQty.Text = devQty.ToString

    End Sub


    ''' <summary>
    ''' Rebuilds both name combos from the library buffer. It refreshes the summary first, which
    ''' also shows that handler's message box, then requests each command's names in number order.
    ''' </summary>
    Private Sub btnRefreshIRDevCmdNameInLibBuf_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim ucDevNameLen As UShort
        Dim ucCmdNameLen As UShort
        Dim devNameArr() As Byte
        Dim cmdNameArr() As Byte
        Dim CmdIdx As UShort

        ret = 0
        ReDim devNameArr(99)
        ReDim cmdNameArr(99)
        ucDevNameLen = 0
        ucCmdNameLen = 0
        CmdIdx = 0

        ' First, get the ir cmd summary array
        btnGetIRCmdSummaryBuff_Click(sender, e)

        cboDeviceName.Items.Clear()
        cboIrCmdNameArr.Items.Clear()

        ' Walks the summary the same contiguous way as in Window_Loaded. The device name is taken
        ' from the last command read for that device, so every command number in the buffer is
        ' requested exactly once. A device with no commands is listed without a name.
        For i = 0 To IrCmdSummaryArr(0) - 1
            ucDevNameLen = 0
            For j = 0 To IrCmdSummaryArr(i + 2) - 1
                ' CmdIdx runs on across devices, so with counts 1, 2, 3 the requests are 1, then 2
                ' and 3, then 4 to 6.
                CmdIdx = CmdIdx + 1
                ret = IR_API_Class.IR_GetIrDevCmdNameInBuffer(CmdIdx, devNameArr, CType(devNameArr.Length, UShort), ucDevNameLen, cmdNameArr, CType(cmdNameArr.Length, UShort), ucCmdNameLen)
                cboIrCmdNameArr.Items.Add(CmdIdx.ToString & "_" & Encoding.UTF8.GetString(cmdNameArr, 0, CType(ucCmdNameLen, Integer)))
            Next

            cboDeviceName.Items.Add((i + 1).ToString & "_" & Encoding.UTF8.GetString(devNameArr, 0, CType(ucDevNameLen, Integer)))
        Next

        ' Selections are set only when both lists have items, so a summary with zero devices
        ' leaves nothing selected.
        If (cboDeviceName.Items.Count() <> 0) And (cboIrCmdNameArr.Items.Count <> 0) Then
            cboDeviceName.SelectedIndex = 0
            cboIrCmdNameArr.SelectedIndex = 0
        End If

    End Sub


    ''' <summary>
    ''' Mode 1 is sent here and 0 in the OFF handler.
    ''' </summary>
    Private Sub btnMRtuLrnON_Click(sender As Object, e As RoutedEventArgs) Handles btnMRtuLrnON.Click
        Dim ret As Integer

        ret = IR_API_Class.IR_LrnModeSet(_comPortNo, _mbID, 1)

        If ret <> 0 Then
            MessageBox.Show("IR-Learn-ON failed", "Error")
        End If
    End Sub

    ''' <summary>
    ''' Waits with the timeout typed in txtRecvTout; ProcStatus starts at 0, and only a value of 1
    ''' after the call counts as learned.
    ''' </summary>
    Private Sub btnIsLearnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim ProcStatus As UShort

        ProcStatus = 0

        ret = IR_API_Class.IR_IsIRLearnOK(_comPortNo, ProcStatus, UShort.Parse(txtRecvTout.Text))
        txtIsLrnOKRtn.Text = ret.ToString

        MessageBox.Show("Is IR-Learning OK? => " & If(ProcStatus = 1, "OK", "Not OK"), "Is IR learning OK?")
    End Sub

    Private Sub btnMRtuLrnOFF_Click(sender As Object, e As RoutedEventArgs) Handles btnMRtuLrnOFF.Click
        Dim ret As Integer

        ret = IR_API_Class.IR_LrnModeSet(_comPortNo, _mbID, 0)

        If ret <> 0 Then
            MessageBox.Show("IR-Learn-OFF failed", "Error")
        End If
    End Sub

    ''' <summary>
    ''' The learned data goes to the command picked in cboIrCmdNameArr, at its index plus one; on
    ''' success the indicator is repainted, so it turns red once data exists.
    ''' </summary>
    Private Sub btnGetIRCmdAfterLrn_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim SelectIdx As Integer


        SelectIdx = cboIrCmdNameArr.SelectedIndex

        ret = IR_API_Class.IR_GetIRCmdAfterLearn(_comPortNo, _mbID, CType(SelectIdx + 1, UShort))
        If ret = 0 Then
            cboIrCmdNameArr_DropDownClosed(sender, e)
            MessageBox.Show("Call IR_GetIRCmdAfterLearn() OK.", "OK")
        Else
            MessageBox.Show("Error in calling IR_GetIRCmdAfterLearn()", "Error")
        End If

    End Sub

    ''' <summary>
    ''' The command number is the name combo index plus one, and the channel byte comes from
    ''' IROutputChArr, so the combo's third item sends 4 and its seventh sends 63.
    ''' </summary>
    Private Sub btnRunCmd_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ret = IR_API_Class.IR_RunCommand(_comPortNo, _mbID, CType(cboIrCmdNameArr.SelectedIndex + 1, UShort), IROutputChArr(cboIROutputCh.SelectedIndex))

        If ret <> 0 Then
            MessageBox.Show("Error in calling IR_RunCommand()", "Error")
        End If

    End Sub

    ''' <summary>
    ''' Clears the selected command in the library and repaints the indicator, even when the call
    ''' fails.
    ''' </summary>
    Private Sub btnClearOneIRDataInLib_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim SelectIdx As Integer
        Dim moduleIndex As UShort = 1

        SelectIdx = cboIrCmdNameArr.SelectedIndex

        ret = IR_API_Class.IR_ClearOneIRLrnDataInAPI(CType(SelectIdx + 1, UShort), moduleIndex)

        If ret <> 0 Then
            MessageBox.Show("IR_ClearOneIRLrnDataInAPI() return error code = " & ret.ToString, "IR_ClearOneIRLrnDataInAPI Error")
        End If

        cboIrCmdNameArr_DropDownClosed(sender, e)

    End Sub

    ''' <summary>
    ''' Paints Rect1 red when the check returns 1 for the selected command and white for any other
    ''' result; cboIrCmdNameArr_SelectionChanged does the same on every selection change.
    ''' </summary>
    Private Sub cboIrCmdNameArr_DropDownClosed(sender As Object, e As EventArgs)
        Dim ret As Integer


        ret = 0

        ret = IR_API_Class.IR_ChkIrDataExistInBuffer(CType(cboIrCmdNameArr.SelectedIndex + 1, UShort))

        If ret = 1 Then
            Rect1.Fill = New SolidColorBrush(Colors.Red)
        Else
            Rect1.Fill = New SolidColorBrush(Colors.White)
        End If
    End Sub

    ''' <summary>
    ''' After a Yes, pushes the edit boxes into the library buffer through
    ''' btnSetIRCmdSummaryBuff_Click, which shows its own hex message, then writes that buffer to
    ''' the module.
    ''' </summary>
    Private Sub btnSetIRCmdSummary_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim moduleIndex As UShort

        ret = 0
        moduleIndex = 1

        Dim messageBoxResult As MessageBoxResult = MessageBox.Show("Before pressing this button, press the ""btnSetIRCmdSummaryBuff"" button in advance in group Step 4 to update the IR cmd summary if necessary. " & vbCrLf & "This button will write the IR command summary in the library buffer" & vbCrLf & "to the flash memory of the IR module." & vbCrLf & "Are you sure to proceed?" & vbCrLf, "Warning", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Exclamation)

        If messageBoxResult = System.Windows.MessageBoxResult.No Then
            Exit Sub
        End If

        btnSetIRCmdSummaryBuff_Click(sender, e)

        ret = IR_API_Class.IR_SetIRCmdSummary(_comPortNo, _mbID, moduleIndex)
        txtSetIRCmdSummaryRtn.Text = ret.ToString
    End Sub


    ''' <summary>
    ''' Runs on the UI thread, queued through Dispatcher.BeginInvoke from the worker loops.
    ''' </summary>
    Private Sub Update_txtIRCmdQtyCurr(cmdDone As Integer)
        txtIRCmdQtyCurr.Text = cmdDone.ToString
    End Sub

    ''' <summary>
    ''' Runs on thDwLDIR. Sends commands 1 to IrCmdCurrTotalCmd to the module one at a time and
    ''' stops at the first nonzero return. The loop bound is read once at the start, so the count
    ''' comes from the last summary get or set.
    ''' </summary>
    Private Sub DownloadIRProcess()
        Dim ret As Integer

        ret = 0
        For ii As Integer = 0 To IrCmdCurrTotalCmd - 1
            ret = IR_API_Class.IR_DLOneIRDataToModule(_comPortNo, _mbID, CUShort(ii + 1))
            If ret <> 0 Then
                MessageBox.Show("Failed to download IR cmds", "Download Error")
                Exit Sub
            End If

            ' Each pass makes a new local for the queued lambda, so each update shows its own pass
            ' number; controls are touched only through the dispatcher, because this is not the UI
            ' thread.
            Dim cmdDone As Integer = ii + 1
            Me.Dispatcher.BeginInvoke(New Callback(Sub() Update_txtIRCmdQtyCurr(cmdDone)))
            ' Waits 50 ms between commands, so six commands spend at least 300 ms sleeping.
            System.Threading.Thread.Sleep(50)
        Next

        ' Reads IrCmdCurrTotalCmd again for the message text.
        MessageBox.Show("Download " & IrCmdCurrTotalCmd.ToString & " IR cmds to the IR modules successfully.", "Download OK")
    End Sub

    ''' <summary>
    ''' Runs the loop on a new thread so the window stays responsive; it is a foreground thread, so
    ''' the process waits for it to finish on exit.
    ''' </summary>
    Private Sub btnDLOneIRDataToModule_Click(sender As Object, e As RoutedEventArgs)
        thDwLDIR = New System.Threading.Thread(AddressOf DownloadIRProcess)
        thDwLDIR.Start()
    End Sub

    Private Sub btnEmitIRCmd_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ' The command number is the combo index + 1, and so is the channel value of cboIROutputCh2:
        ' "1", "2" and "1 + 2" send 1, 2 and 3.
        ret = IR_API_Class.IR_EmitIrSignal(_comPortNo, _mbID, CType(cboIRCmdNo.SelectedIndex + 1, UShort), CByte(cboIROutputCh2.SelectedIndex + 1))
    End Sub


    ''' <summary>
    ''' Reads the summary stored in the module rather than the library buffer; IrCmdSummaryArr and
    ''' the totals change only when the call returns 0.
    ''' </summary>
    Private Sub btnGetIRCmdSummary_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer
        Dim moduleIndex As UShort
        Dim irCmdQtyArr() As UShort
        Dim Msg As String
        Dim i As Integer

        ret = 0
        moduleIndex = 1
        ReDim irCmdQtyArr(12)   ' (0 to 12)

        Msg = String.Empty
        ret = IR_API_Class.IR_GetIRCmdSummary(_comPortNo, _mbID, moduleIndex, irCmdQtyArr, CType(irCmdQtyArr.Length, UShort))

        txtGetIRCmdSummaryRtn.Text = ret.ToString
        If ret = 0 Then
            For i = 0 To irCmdQtyArr.Length - 1
                If i = (irCmdQtyArr.Length - 1) Then
                    Msg = Msg & irCmdQtyArr(i).ToString
                Else
                    Msg = Msg & irCmdQtyArr(i).ToString & "-"
                End If

                IrCmdSummaryArr(i) = irCmdQtyArr(i)

            Next

            txtGetIRCmdSummary.Text = Msg
            IrDeviceTotalQty = irCmdQtyArr(0)
            IrCmdCurrTotalCmd = irCmdQtyArr(1)
            MessageBox.Show("Get IR Cmd Summary OK!", "Success")
        Else
            MessageBox.Show("Failed to Get IR Cmd Summary!", "Error")
        End If

    End Sub

    ''' <summary>
    ''' Runs on thLDIR, the reverse of DownloadIRProcess. Command numbers 1 to IrCmdCurrTotalCmd are
    ''' loaded from the module back into the library, stopping at the first failure, with the same
    ''' progress box and 50 ms pacing.
    ''' </summary>
    Private Sub LoadIRProcess()
        Dim ret As Integer

        ret = 0
        For ii As Integer = 0 To IrCmdCurrTotalCmd - 1
            ret = IR_API_Class.IR_LDOneIRDataToAPI(_comPortNo, _mbID, CUShort(ii + 1))
            If ret <> 0 Then
                MessageBox.Show("Failed to load IR cmds", "load Error")
                Exit Sub
            End If

            Dim cmdDone As Integer = ii + 1
            Me.Dispatcher.BeginInvoke(New Callback(Sub() Update_txtIRCmdQtyCurr(cmdDone)))
            System.Threading.Thread.Sleep(50)
        Next

        MessageBox.Show("Load " & IrCmdCurrTotalCmd.ToString & " IR cmds back to the IR API library successfully.", "Load back OK")
    End Sub

    Private Sub btnLDOneIRDataToAPI_Click(sender As Object, e As RoutedEventArgs)
        thLDIR = New System.Threading.Thread(AddressOf LoadIRProcess)
        thLDIR.Start()
    End Sub

    ''' <summary>
    ''' Jumps the command combo to the first command of the chosen device by adding up the counts of
    ''' the devices before it. With counts 1, 2, 3, picking device 3 (index 2) adds 1 + 2 = 3 and
    ''' selects index 3, which is command 4. With no selection the loop does not run, and index 0 is
    ''' chosen.
    ''' </summary>
    Private Sub cboDeviceName_DropDownClosed(sender As Object, e As EventArgs)
        Dim cbo As ComboBox = CType(sender, ComboBox)
        Dim cboCmdIdx As Integer

        cboCmdIdx = 0
        For i As Integer = 0 To cbo.SelectedIndex - 1
            cboCmdIdx = cboCmdIdx + IrCmdSummaryArr(i + 2)
        Next

        ' Changing the selection fires cboIrCmdNameArr_SelectionChanged, which repaints the
        ' indicator.
        cboIrCmdNameArr.SelectedIndex = cboCmdIdx
    End Sub

    Private Sub cboIrCmdNameArr_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim ret As Integer


        ret = 0

        ret = IR_API_Class.IR_ChkIrDataExistInBuffer(CType(cboIrCmdNameArr.SelectedIndex + 1, UShort))

        If ret = 1 Then
            Rect1.Fill = New SolidColorBrush(Colors.Red)
        Else
            Rect1.Fill = New SolidColorBrush(Colors.White)
        End If
    End Sub

    ''' <summary>
    ''' Saves to the path typed in txtFilePath_Save; any nonzero return is a failure.
    ''' </summary>
    Private Sub btnSaveIRCmdToFile_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ret = IR_API_Class.IR_SaveIRCmdsToFile(txtFilePath_Save.Text)
        txtSaveIRCmdToFileRtn.Text = ret.ToString

        If ret <> 0 Then
            MessageBox.Show("Save failed.")
        End If
    End Sub

    Private Sub btnLoadIRCmdToFile_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ret = IR_API_Class.IR_LoadIRCmdsFromFile(txtFilePath_Load.Text)
        txtLoadIRCmdToFileRtn.Text = ret.ToString

        If ret <> 0 Then
            MessageBox.Show("Load failed.")
        End If
    End Sub

    Private Sub btnGetMBRecvTOut_Click(sender As Object, e As RoutedEventArgs)
        Dim ret As Integer

        ' The call's return value is the timeout itself, shown as is.
        ret = IR_API_Class.IR_GetModbusRecvTimeout()
        txtRecvTout1.Text = ret.ToString

    End Sub

    Private Sub btnSetMBRecvTOut_Click(sender As Object, e As RoutedEventArgs)

        ' The text is parsed as Integer, then narrowed by CUShort, so non-numeric text throws a
        ' FormatException and numbers outside 0 to 65535 throw an OverflowException.
        IR_API_Class.IR_SetModbusRecvTimeout(CUShort(Integer.Parse(txtRecvTout1.Text)))

    End Sub
End Class
