' Shared helpers for a Windows CE device, all called on the class itself with no instance state.
' Input and message dialogs are built in code as modal forms, and one shared key handler lets
' Enter accept them; the input dialog also raises the soft input panel while it is open. Other
' helpers call coredll for sounds, the input panel, the taskbar and window styles, read a device
' ID through KernelIoControl, and find an adapter MAC through iphlpapi. DownloadFile streams an
' HTTP response to disk, raises DownloadFileProgress as it goes, and leaves a status text in
' DownloadFileResult for the caller to read afterwards.
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.IO
Imports System.Text


Public Class CEFunctions

    ''' <summary>
    ''' Flag bits passed as dwFlags to PlaySound. SND_MEMORY makes the call treat its first argument
    ''' as sound data in memory rather than a name, which is why a Byte() overload exists.
    ''' </summary>
    Private Enum Flags As Integer
        SND_SYNC = &H0
        SND_ASYNC = &H1
        SND_NODEFAULT = &H2
        SND_MEMORY = &H4
        SND_LOOP = &H8
        SND_NOSTOP = &H10
        SND_NOWAIT = &H2000
        SND_ALIAS = &H10000
        SND_ALIAS_ID = &H110000
        SND_FILENAME = &H20000
        SND_RESOURCE = &H40004
    End Enum

    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function PlaySound(ByVal lpszName As String, ByVal hModule As IntPtr, ByVal dwFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Overload used by Beep to play a sound held in a resource byte array, together with
    ''' SND_MEMORY.
    ''' </summary>
    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function PlaySound(ByVal lpszName As Byte(), ByVal hModule As IntPtr, ByVal dwFlags As Integer) As Boolean
    End Function

    'Lager lyd (for å kunne lage andre lyder enn windows tillater)
    Enum BeepType As Integer
        BeepError = 0
        BeepAttention = 1
        BeepSuccess = 2
    End Enum

    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function FindWindowW(ByVal lpClass As String, ByVal lpWindow As String) As IntPtr
    End Function

    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal state As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Called with 1 to show the soft input panel and 0 to hide it; InputBox, HideKeyboard and
    ''' ShowKeyboard all go through it.
    ''' </summary>
    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function SipShowIM(ByVal dwFlag As Int16) As Short
    End Function

    <DllImportAttribute("Coredll.dll", SetLastError:=True)> _
    Private Shared Function KernelIoControl( _
                ByVal IoControlCode As Integer, _
                ByVal InputBuffer As IntPtr, _
                ByVal InputBufferSize As Integer, _
                ByVal OutputBuffer() As Byte, _
                ByVal OutputBufferSize As Integer, _
                ByRef BytesReturned As Integer) _
                As Boolean
    End Function

    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImportAttribute("Coredll.dll")> _
    Private Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImportAttribute("Coredll.dll")> _
    Public Shared Function GetSystemMetrics(ByVal smIndex As Integer) As Integer
    End Function

    Enum SystemMetric As Integer
        SM_CXVSCROLL = 2
    End Enum

    ''' <summary>
    ''' Returns the typed text when the user confirms with OK or Enter. It returns Nothing on cancel
    ''' or when the form is closed, so callers can tell a cancel apart from an empty entry.
    ''' </summary>
    Public Shared Function InputBox(ByVal Prompt As String, ByVal Heading As String) As String
        Dim InputForm As New Form
        InputForm.KeyPreview = True
        ' With KeyPreview set, the form sees Enter before the text box does, so InputForm_KeyDown
        ' can accept the dialog from any control.
        AddHandler InputForm.KeyDown, AddressOf InputForm_KeyDown
        InputForm.Text = Heading
        InputForm.MinimizeBox = False
        InputForm.MaximizeBox = False

        Dim InputLabel As New Label
        InputLabel.Width = InputForm.Width - 10
        InputLabel.Text = Prompt
        InputLabel.Top = 5
        InputLabel.Left = 5
        InputForm.Controls.Add(InputLabel)

        Dim InputTextbox As New TextBox
        InputTextbox.Width = InputForm.Width - 10
        InputTextbox.Left = 5
        InputTextbox.Top = InputLabel.Bottom + 5
        InputForm.Controls.Add(InputTextbox)

        Dim InputButton As Button

        InputButton = New Button
        InputButton.Text = "OK"
        InputButton.Top = InputTextbox.Bottom + 5
        InputButton.Left = 5
        InputButton.Height = 50
        InputButton.DialogResult = DialogResult.OK
        InputForm.Controls.Add(InputButton)

        InputButton = New Button
        InputButton.Text = "Avbryt"
        InputButton.Top = InputTextbox.Bottom + 5
        ' Places the cancel button against the right edge, using the form's Right less a 5 pixel
        ' margin.
        InputButton.Left = InputForm.Right - 5 - InputButton.Width
        InputButton.Height = 50
        InputButton.DialogResult = DialogResult.Cancel
        InputForm.Controls.Add(InputButton)

        ' Height minus client height is the size of the frame and caption; adding the last
        ' button's bottom plus 5 makes the client area end just under the buttons. For example, a
        ' form 300 high with a 270 client area and a button bottom at 120 becomes 30 + 125 = 155.
        InputForm.Height = InputForm.Height - InputForm.ClientSize.Height + InputButton.Bottom + 5

        ' The panel is shown before the modal loop starts and hidden again on both outcomes, while
        ' Dispose in Finally frees the form even if ShowDialog throws.
        SipShowIM(1)
        Try
            If InputForm.ShowDialog = DialogResult.OK Then
                SipShowIM(0)
                Return InputTextbox.Text
            Else
                SipShowIM(0)
                Return Nothing
            End If
        Finally
            InputForm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Shared by InputBox and MessageBox; setting DialogResult ends the modal ShowDialog loop, so
    ''' Enter acts like pressing OK.
    ''' </summary>
    Private Shared Sub InputForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Dim InputForm As Form = CType(sender, Form)
            InputForm.DialogResult = DialogResult.OK 'Lukker automatisk
            InputForm.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sizes its label to the measured prompt and then fits the form around it, so a long prompt
    ''' grows the box downward.
    ''' </summary>
    Public Shared Sub MessageBox(ByVal Prompt As String, ByVal Heading As String, ByVal Icon As MessageBoxIcon)
        Dim MsgBoxForm As New Form
        MsgBoxForm.KeyPreview = True
        AddHandler MsgBoxForm.KeyDown, AddressOf InputForm_KeyDown
        MsgBoxForm.Text = Heading
        MsgBoxForm.MinimizeBox = False
        MsgBoxForm.MaximizeBox = False

        Select Case Icon
            Case MessageBoxIcon.Information

            Case MessageBoxIcon.Warning

            Case MessageBoxIcon.Error

            Case MessageBoxIcon.Question

        End Select

        Dim MsgBoxLabel As New Label
        MsgBoxLabel.TextAlign = ContentAlignment.TopCenter
        MsgBoxLabel.Text = Prompt
        MsgBoxLabel.Top = 5
        MsgBoxLabel.Left = 5
        MsgBoxLabel.Width = MsgBoxForm.ClientSize.Width - 10

        'Compute height:
        Dim g As Graphics = MsgBoxForm.CreateGraphics
        ' Each piece split on carriage return counts as at least one line of the first line's
        ' height. A piece wider than the usable width (label width less 5) counts as that many
        ' wrapped lines, rounded up; for example, with a usable width of 225, a piece measuring
        ' 500 counts as Ceiling(2.22) = 3 lines.
        Dim strLines() As String = Prompt.Split(vbCr)
        Dim lineSize As SizeF = g.MeasureString(strLines(0), MsgBoxLabel.Font)
        Dim requiredHeight As Single = 0
        Dim requiredWidth As Single
        For Each strLine As String In strLines
            requiredWidth = g.MeasureString(strLine, MsgBoxLabel.Font).Width
            If requiredWidth > MsgBoxLabel.Width - 5 Then
                requiredHeight += lineSize.Height * Math.Ceiling(requiredWidth / (MsgBoxLabel.Width - 5))
            Else
                requiredHeight += lineSize.Height
            End If
        Next
        g.Dispose()
        MsgBoxLabel.Height = CType(requiredHeight, Integer)

        MsgBoxForm.Controls.Add(MsgBoxLabel)

        Dim MsgBoxButton As Button

        MsgBoxButton = New Button
        MsgBoxButton.Text = "OK"
        MsgBoxButton.Top = MsgBoxLabel.Bottom + 5
        ' Centres the OK button horizontally within the form's width.
        MsgBoxButton.Left = (MsgBoxForm.Width - MsgBoxButton.Width) / 2
        MsgBoxButton.Height = 50
        MsgBoxButton.DialogResult = DialogResult.OK
        MsgBoxForm.Controls.Add(MsgBoxButton)

        ' Same fit as in InputBox: the frame size plus the button's bottom and a 5 pixel margin.
        MsgBoxForm.Height = MsgBoxForm.Height - MsgBoxForm.ClientSize.Height + MsgBoxButton.Bottom + 5

        MsgBoxForm.ShowDialog()
        MsgBoxForm.Dispose()

    End Sub

    ''' <summary>
    ''' Set by every DownloadFile call, either to an error text with the exception message or to a
    ''' done text. It is shared by all callers, so it should be read right after the call.
    ''' </summary>
    Public Shared DownloadFileResult As String

    ''' <summary>
    ''' Raised inside DownloadFile on the calling thread with a value from 0 to 100; handlers run
    ''' before each chunk is written.
    ''' </summary>
    Public Shared Event DownloadFileProgress(ByVal Percentage As Integer)

    ''' <summary>
    ''' These sizes fix the marshalled array lengths in IP_ADAPTER_INFO; the name and description
    ''' arrays get 4 extra bytes each.
    ''' </summary>
    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8


    Public Enum AdapterType As Integer
        MIB_IF_TYPE_OTHER = 1
        MIB_IF_TYPE_ETHERNET = 6
        MIB_IF_TYPE_TOKENRING = 9
        MIB_IF_TYPE_FDDI = 15
        MIB_IF_TYPE_PPP = 23
        MIB_IF_TYPE_LOOPBACK = 24
        MIB_IF_TYPE_SLIP = 28
    End Enum

    ''' <summary>
    ''' Holds a dotted IPv4 address as zero-terminated ASCII text in a fixed 16 byte array.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure IP_ADDRESS_STRING
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> _
        Public Address() As Byte
    End Structure

    ''' <summary>
    ''' One item of a linked list of addresses; Next points to the following item or is zero at the
    ''' end.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Structure IP_ADDR_STRING
        Public [Next] As IntPtr
        Public IpAddress As IP_ADDRESS_STRING
        Public Mask As IP_ADDRESS_STRING
        Public Context As Integer
    End Structure

    ''' <summary>
    ''' Field order and sizes must match the native adapter record exactly. PtrToStructure copies it
    ''' field by field, so a misplaced field shifts every one after it, including Next.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class IP_ADAPTER_INFO
        Public [Next] As IntPtr
        Public ComboIndex As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=MAX_ADAPTER_NAME_LENGTH + 4)> _
        Public AdapterName() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=MAX_ADAPTER_DESCRIPTION_LENGTH + 4)> _
        Public AdapterDescription() As Byte
        Public AddressLength As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=MAX_ADAPTER_ADDRESS_LENGTH)> _
        Public Address() As Byte
        Public Index As Integer
        Public Type As AdapterType
        Public DhcpEnabled As Integer
        Public CurrentIpAddress As IntPtr
        Public IpAddressList As IP_ADDR_STRING
        Public GatewayList As IP_ADDR_STRING
        Public DhcpServer As IP_ADDR_STRING
        Public HaveWins As Boolean
        Public PrimaryWinsServer As IP_ADDR_STRING
        Public SecondaryWinsServer As IP_ADDR_STRING
        Public LeaseObtained As Integer 'Time_t
        Public LeaseExpires As Integer 'Time_t
    End Class

    <DllImportAttribute("iphlpapi.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function GetAdaptersInfo(ByVal pAdapterInfo As IntPtr, ByRef pBufOutLen As ULong) As UInteger
    End Function

    ''' <summary>
    ''' Returns True once the file is written, or False after any exception, with the reason in
    ''' DownloadFileResult. FileMode.Create replaces an existing file, so a failed download can
    ''' leave a partial file at localFile.
    ''' </summary>
    Public Shared Function DownloadFile(ByVal localFile As String, ByVal downloadUrl As String) As Boolean
        Dim response As HttpWebResponse = Nothing
        Dim fs As FileStream = Nothing
        Try
            Dim request As HttpWebRequest = WebRequest.Create(downloadUrl)
            request.Method = "GET"
            response = request.GetResponse
            Dim stream As Stream = response.GetResponseStream
            fs = New FileStream(localFile, FileMode.Create)
            Dim buffer(4096) As Byte
            Dim r As Integer
            Dim totalBytes As Integer = 0
            While True
                ' Read returns 0 at the end of the stream, which ends the loop.
                r = stream.Read(buffer, 0, buffer.Length)
                If r <= 0 Then
                    Exit While
                End If
                totalBytes += r
                ' The percentage is bytes so far over Content-Length, and it is raised before
                ' each chunk is written. For example, 4097 of 10000 bytes gives 40.97, which
                ' rounds to 41. Without a Content-Length (-1) no percentage is known.
                If response.ContentLength > 0 Then RaiseEvent DownloadFileProgress(CType(totalBytes / response.ContentLength * 100, Integer))
                fs.Write(buffer, 0, r)
            End While
            stream.Close()
            fs.Close()
        Catch ex As System.Exception
            CEFunctions.DownloadFileResult = "Kunne ikke hente ned oppdatering (" & ex.Message & ")"
            Return False
        Finally
            ' A failure partway leaves neither the local file open nor the response unreleased.
            If fs IsNot Nothing Then fs.Close()
            If response IsNot Nothing Then response.Close()
        End Try
        ' Reached only when the loop finished without an exception, since the Catch returns early.
        CEFunctions.DownloadFileResult = "Oppdatering hentet ned"
        Return True
    End Function

    Const GWL_STYLE As Integer = -16

    ''' <summary>
    ''' Reads the button's window style and writes it back with bit &amp;H2000 set, keeping every
    ''' other style bit.
    ''' </summary>
    Public Shared Sub SetButtonStyle(ByVal btn As Button)
        Dim l As Integer = GetWindowLong(btn.Handle, GWL_STYLE)
        SetWindowLong(btn.Handle, GWL_STYLE, l Or &H2000)
    End Sub

    ''' <summary>
    ''' Error and attention play the same embedded sound from resources, passed as bytes with
    ''' SND_MEMORY and no module handle.
    ''' </summary>
    Public Shared Sub Beep(ByVal beepType As BeepType)
        Select Case beepType
            Case CEFunctions.BeepType.BeepError
                PlaySound(My.Resources.closebeep, IntPtr.Zero, Flags.SND_MEMORY)
            Case CEFunctions.BeepType.BeepAttention
                PlaySound(My.Resources.closebeep, IntPtr.Zero, Flags.SND_MEMORY)
            Case CEFunctions.BeepType.BeepSuccess

        End Select
    End Sub

    Public Shared Sub HideKeyboard()
        SipShowIM(0)
    End Sub

    Public Shared Sub ShowKeyboard()
        SipShowIM(1)
    End Sub

    ''' <summary>
    ''' Looks up the taskbar window by its class name and shows it with state 1; if no such window
    ''' exists, nothing happens. HideTaskbar does the same with state 0.
    ''' </summary>
    Public Shared Sub ShowTaskbar()
        Dim h As IntPtr = FindWindowW("HHTaskBar", Nothing)
        If h <> IntPtr.Zero Then
            ShowWindow(h, 1)
        End If
    End Sub

    Public Shared Sub HideTaskbar()
        Dim h As IntPtr = FindWindowW("HHTaskBar", Nothing)
        If h <> IntPtr.Zero Then
            ShowWindow(h, 0)
        End If
    End Sub

    ''' <summary>
    ''' Asks the HAL for the device ID and formats it as hex text; returns Nothing when the call
    ''' fails.
    ''' </summary>
    Public Shared Function GetDeviceID() As String
        Dim BytesReturned As Integer
        ' A Dim bound of 256 gives 257 bytes, and that full length is passed as the output size.
        Dim OutputBuff(256) As Byte
        Dim OutputBuffSize As Integer = OutputBuff.Length
        BytesReturned = 0

        OutputBuff(0) = 0
        OutputBuff(1) = 1

        If Not (KernelIoControl(IOCTL_HAL_GET_DEVICEID, IntPtr.Zero, _
                                0, OutputBuff, OutputBuffSize, BytesReturned)) Then
            Return Nothing
        End If

        ' The returned record holds offsets and a length, read as 32 bit values at bytes 4, 12 and
        ' 16, that locate the ID bytes inside the same buffer.
        Dim idStartOffset As Integer = BitConverter.ToInt32(OutputBuff, 4)
        Dim idTrailingOffset As Integer = BitConverter.ToInt32(OutputBuff, 12)
        Dim idTrailingLength As Integer = BitConverter.ToInt32(OutputBuff, 16)

        Dim DeviceID As New StringBuilder()

        ' Ten bytes from the start offset are printed as one 32 bit and three 16 bit values, and
        ' the trailing bytes follow as two hex digits each.
        DeviceID.Append(String.Format("{0:X8}-{1:X4}-{2:X4}-{3:X4}-", _
            BitConverter.ToInt32(OutputBuff, idStartOffset + 0), _
            BitConverter.ToInt16(OutputBuff, idStartOffset + 4), _
            BitConverter.ToInt16(OutputBuff, idStartOffset + 6), _
            BitConverter.ToInt16(OutputBuff, idStartOffset + 8)))

        For offset As Integer = idTrailingOffset To idTrailingOffset + idTrailingLength - 1
            DeviceID.Append(String.Format("{0:X2}", OutputBuff(offset)))
        Next

        ' TrimEnd removes every trailing "0" character, so trailing bytes ending in 10 00 show as
        ' "1".
        Return DeviceID.ToString().TrimEnd("0")
    End Function

    Const IOCTL_HAL_GET_DEVICEID As Integer = &H1010054

    Public Shared Function GetFirstMacAddress(ByVal Type As AdapterType, ByVal OnlyWithIpAddress As Boolean) As String

        Dim infSize As Integer
        Dim ptr As IntPtr
        Dim result As IntPtr
        Dim error_ As Integer
        Dim entry As IP_ADAPTER_INFO
        Dim ip As String
        Dim ipAddr As IP_ADDR_STRING
        Dim mac As String

        ' The first call uses room for one record; when more room is needed, the API reports the
        ' required size back through infSize.
        infSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(IP_ADAPTER_INFO))
        ptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(infSize)


        error_ = GetAdaptersInfo(ptr, infSize)
        ' The buffer is grown to the reported size and the query is repeated once.
        If (error_ = &H6F) Then ' ERROR_BUFFER_OVERFLOW
            ptr = System.Runtime.InteropServices.Marshal.ReAllocHGlobal(ptr, New IntPtr(infSize))
            error_ = GetAdaptersInfo(ptr, infSize)
        End If

        Dim found As String = Nothing

        If (error_ = 0) Then

            ' The Next pointers in each record point into this same buffer, so it must stay
            ' allocated until the walk ends and is freed only after it.
            result = ptr
            Do

                entry = System.Runtime.InteropServices.Marshal.PtrToStructure(result, GetType(IP_ADAPTER_INFO))

                If entry.Type = Type Then
                    ' Without a current address the adapter's first listed address is read.
                    ipAddr = If(entry.CurrentIpAddress = IntPtr.Zero, entry.IpAddressList, System.Runtime.InteropServices.Marshal.PtrToStructure(entry.CurrentIpAddress, GetType(IP_ADDR_STRING)))
                    ' The text runs up to the first zero byte of the 16 byte array.
                    ip = System.Text.Encoding.ASCII.GetString(ipAddr.IpAddress.Address, 0, Array.IndexOf(ipAddr.IpAddress.Address, CByte(0)))
                    If OnlyWithIpAddress = False OrElse ip <> "0.0.0.0" Then

                        ' Only the first six address bytes are formatted, as dash-separated hex
                        ' pairs.
                        mac = String.Format("{0:X2}-{1:X2}-{2:X2}-{3:X2}-{4:X2}-{5:X2}", _
                                                              entry.Address(0), _
                                                              entry.Address(1), _
                                                              entry.Address(2), _
                                                              entry.Address(3), _
                                                              entry.Address(4), _
                                                              entry.Address(5))

                        If mac <> "00-00-00-00-00-00" Then
                            found = mac
                            Exit Do
                        End If
                    End If
                End If

                ' A zero Next marks the last adapter and ends the loop.
                result = entry.[Next]

            Loop While Not result = IntPtr.Zero

        End If

        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr)

        Return found


    End Function
End Class
