' Runs a two-pane terminal for a master and a slave serial module, where each pane has its own
' port field, receive buffer, lock and log, and a role value picks which set the shared methods
' use. Connecting builds and opens a port, sends a plain "AT", saves the port name and speed to
' settings and locks that pane's selectors. Disconnecting closes, disposes and clears the port and
' unlocks them. Received text is collected per role until CR LF and each complete non-blank line
' is logged. Every command button goes through SendCommand, which appends CR LF and logs what was
' sent.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Text
Imports System.Reflection
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Handlers here are wired by name from the window markup (Click, DropDownOpened, GotFocus,
''' LostFocus, Closing), except Window_Loaded, which uses Handles.
''' </summary>
Class MainWindow
    ''' <summary>
    ''' Nothing until the first connect attempt. ConnectPort assigns it through ByRef, and
    ''' DisconnectPort sets it back to Nothing when given this field.
    ''' </summary>
    Private MasterPort As SerialPortWithRole ' Порт мастера
    Private SlavePort As SerialPortWithRole  ' Порт слейва

    ' Буферы для сборки полных строк (на случай, если AT-ответ придёт частями)
    Private MasterBuffer As New StringBuilder()
    ''' <summary>
    ''' Like MasterBuffer, it holds only the text after the last CR LF received for its role;
    ''' Port_DataReceived fills either buffer, and DisconnectPort empties it.
    ''' </summary>
    Private SlaveBuffer As New StringBuilder()

    ' Блокировки для потокобезопасной работы с буферами
    Private ReadOnly MasterLock As New Object()
    ''' <summary>
    ''' One lock per buffer, so master and slave data are processed without waiting on each other.
    ''' </summary>
    Private ReadOnly SlaveLock As New Object()

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        LoadComPorts()

        ' Both command groups start disabled and the selectors enabled, which is the state with no
        ' open port.
        SetGuiDisconnectedState(SerialPortWithRole.Roles.Master)
        SetGuiDisconnectedState(SerialPortWithRole.Roles.Slave)

    End Sub

    ''' <summary>
    ''' Both lists get the same names from SerialPort.GetPortNames. Each then restores its saved
    ''' port name if that port is still present, or else picks the first entry. With no ports, both
    ''' lists stay empty and nothing is selected.
    ''' </summary>
    Private Sub LoadComPorts()
        ' Очищаем выпадающие списки
        cmbMasterPort.Items.Clear()
        cmbSlavePort.Items.Clear()


        ' Получаем список доступных COM-портов
        Dim ports As String() = SerialPort.GetPortNames()

        For Each port In ports
            cmbMasterPort.Items.Add(port)
            cmbSlavePort.Items.Add(port)
        Next

        ' Выбираем первый порт по умолчанию (если есть)
        With cmbMasterPort
            If .Items.Count > 0 Then
                If .Items.Contains(My.Settings.MName) Then
                    .SelectedValue = My.Settings.MName
                Else
                    .SelectedIndex = 0
                End If
            End If
        End With

        ' The speed is restored from settings whether or not any port was found.
        cmbMasterBaud.SelectedValue = My.Settings.MBaud

        With cmbSlavePort
            If .Items.Count > 0 Then
                If .Items.Contains(My.Settings.SName) Then
                    .SelectedValue = My.Settings.SName
                Else
                    .SelectedIndex = 0
                End If
            End If

        End With

        cmbSlaveBaud.SelectedValue = My.Settings.SBaud
    End Sub

    ' === ЛОГИРОВАНИЕ ===
    Private Sub LogMessage(role As SerialPortWithRole.Roles, message As String, Optional isTx As Boolean = False)
        ' Выполнить в GUI-потоке (так как обновляем UI)
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                  ' BeginInvoke only queues the append, so a serial
                                                  ' thread never waits on a UI thread that is itself
                                                  ' waiting in Close for that thread.
                                                  ' Entries read "<<< time text" for received data and
                                                  ' ">>> time text" for sent data, with the time in
                                                  ' the current culture's long time pattern. A role
                                                  ' matching neither branch writes nothing.
                                                  Dim timeStamp As String = If(isTx, $">>> {Now:T} ", $"<<< {Now:T} ") ' >>> - TX, <<< - RX
                                                  If role = SerialPortWithRole.Roles.Master Then
                                                      txtLogMaster.AppendText($"{timeStamp}{message}{Environment.NewLine}")
                                                      txtLogMaster.ScrollToEnd()
                                                  ElseIf role = SerialPortWithRole.Roles.Slave Then
                                                      txtLogSlave.AppendText($"{timeStamp}{message}{Environment.NewLine}")
                                                      txtLogSlave.ScrollToEnd()
                                                  End If
                                              End Sub)
    End Sub

    ' === ПОДКЛЮЧЕНИЕ МАСТЕРА ===
    Private Sub BtnConnectMaster_Click(sender As Object, e As RoutedEventArgs)
        ' Если порт уже открыт - отключаем
        If MasterPort IsNot Nothing AndAlso MasterPort.IsOpen Then
            ' The same button toggles: an open port is closed here and the connect path is
            ' skipped.
            DisconnectPort(MasterPort)
            Exit Sub
        End If

        ' Settings are written only after ConnectPort reports success, so a failed attempt leaves
        ' the previously saved port and speed in place.
        If ConnectPort(SerialPortWithRole.Roles.Master, MasterPort, cmbMasterPort.Text, CInt(cmbMasterBaud.Text)) Then
            My.Settings.MName = MasterPort.PortName
            My.Settings.MBaud = MasterPort.BaudRate
            My.Settings.Save()
            SetGuiConnectedState(SerialPortWithRole.Roles.Master)
        End If
    End Sub

    ' === ПОДКЛЮЧЕНИЕ СЛЕЙВА ===
    Private Sub BtnConnectSlave_Click(sender As Object, e As RoutedEventArgs)
        ' Если порт уже открыт - отключаем
        If SlavePort IsNot Nothing AndAlso SlavePort.IsOpen Then
            DisconnectPort(SlavePort)
            Exit Sub
        End If

        ' Slave counterpart of the master toggle, saving SName and SBaud instead.
        If ConnectPort(SerialPortWithRole.Roles.Slave, SlavePort, cmbSlavePort.Text, CInt(cmbSlaveBaud.Text)) Then
            My.Settings.SName = SlavePort.PortName
            My.Settings.SBaud = SlavePort.BaudRate
            My.Settings.Save()
            SetGuiConnectedState(SerialPortWithRole.Roles.Slave)
        End If
    End Sub


    ''' <summary>
    ''' ByRef lets this clear the caller's own variable; given MasterPort or SlavePort, the field
    ''' itself becomes Nothing, which the IsNot Nothing checks elsewhere rely on. A Nothing argument
    ''' is ignored.
    ''' </summary>
    Private Sub DisconnectPort(ByRef port As SerialPortWithRole)
        If port IsNot Nothing Then
            ' The role is read before Dispose and the Nothing assignment because the GUI reset at
            ' the end still needs it.
            Dim role As SerialPortWithRole.Roles = port.Role
            If port.IsOpen Then
                port.Close()
                ' Only an open port gets the log line, but dispose and GUI reset happen either
                ' way.
                LogMessage(port.Role, $"{port.Role} отключён.")
            End If
            port.Dispose()
            port = Nothing
            ' A partial line left from this session must not start the next session's first line.
            SyncLock If(role = SerialPortWithRole.Roles.Master, MasterLock, SlaveLock)
                Dim buffer As StringBuilder = If(role = SerialPortWithRole.Roles.Master, MasterBuffer, SlaveBuffer)
                buffer.Clear()
            End SyncLock
            SetGuiDisconnectedState(role)
        End If
    End Sub

    ''' <summary>
    ''' While connected, the port and speed selectors are locked so they keep showing the open
    ''' port's settings, the button reads Disconnect, and the role's command group is enabled.
    ''' SetGuiDisconnectedState below reverses exactly these four changes.
    ''' </summary>
    Private Sub SetGuiConnectedState(role As SerialPortWithRole.Roles)
        If role = SerialPortWithRole.Roles.Master Then
            btnConnectMaster.Content = "Отключить"
            cmbMasterBaud.IsEnabled = False
            cmbMasterPort.IsEnabled = False
            commandsMaster.IsEnabled = True
        ElseIf role = SerialPortWithRole.Roles.Slave Then
            btnConnectSlave.Content = "Отключить"
            cmbSlaveBaud.IsEnabled = False
            cmbSlavePort.IsEnabled = False
            commandsSlave.IsEnabled = True
        End If
    End Sub

    Private Sub SetGuiDisconnectedState(role As SerialPortWithRole.Roles)
        If role = SerialPortWithRole.Roles.Master Then
            btnConnectMaster.Content = "Подключить"
            cmbMasterBaud.IsEnabled = True
            cmbMasterPort.IsEnabled = True
            commandsMaster.IsEnabled = False
        ElseIf role = SerialPortWithRole.Roles.Slave Then
            btnConnectSlave.Content = "Подключить"
            cmbSlaveBaud.IsEnabled = True
            cmbSlavePort.IsEnabled = True
            commandsSlave.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the port opened. Any exception from construction or Open is logged
    ''' with the role and returns False after resetting that role's GUI. Through ByRef, the new
    ''' object is stored in the caller's field before Open, so after a failed open DisconnectPort
    ''' disposes it and clears the field. An already open port is reported
    ''' and left as it is.
    ''' </summary>
    Private Function ConnectPort(role As SerialPortWithRole.Roles, ByRef port As SerialPortWithRole, portName As String, baudRate As Integer) As Boolean
        If port IsNot Nothing AndAlso port.IsOpen Then
            LogMessage(port.Role, $"{port.Role} уже подключён.")
            Return False
        End If

        Try
            ' Framing is fixed at 8 data bits, no parity and one stop bit; only the name and speed
            ' come from the UI. The 1000 ms write timeout bounds how long SendCommand can block.
            port = New SerialPortWithRole(portName, baudRate, Parity.None, 8, StopBits.One, role) With {
                .ReadTimeout = 1000,
                .WriteTimeout = 1000
            }

            ' Обработчик приёма данных
            AddHandler port.DataReceived, AddressOf Port_DataReceived
            ' Handlers are attached before Open so data arriving right after opening already
            ' reaches Port_DataReceived.
            AddHandler port.PortDisconnected, AddressOf Port_Disconnected

            port.Open()

            LogMessage(port.Role, $"{port.Role} успешно подключён к {portName} ({baudRate} бод).")

            ' The reply to this AT arrives later through Port_DataReceived. SendCommand catches
            ' its own errors, so a failed write is logged but the method still returns True.
            SendCommand(role, port, "AT") ' Пробуем установить связь с BT-устройством
            Return True

        Catch ex As Exception
            DisconnectPort(port)
            SetGuiDisconnectedState(role)
            LogMessage(role, $"Ошибка подключения {role}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the Abnormal state adds the warning line; every state ends in DisconnectPort.
    ''' </summary>
    Private Sub Port_Disconnected(port As SerialPortWithRole, state As SerialPortWithRole.Disconnection)
        If state = SerialPortWithRole.Disconnection.Abnormal Then
            LogMessage(port.Role, $"{port.Role} был физически отключён!")
        End If
        DisconnectPort(port)
    End Sub


    ' === ОБРАБОТКА ДАННЫХ ОТ ПОРТА ===
    Private Sub Port_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        ' The sender's role picks the buffer and lock, so this one handler serves both ports.
        Dim port As SerialPortWithRole = DirectCast(sender, SerialPortWithRole)
        Dim isMaster As Boolean = (port.Role = SerialPortWithRole.Roles.Master)

        ' Выбираем нужный буфер и блокировку
        Dim buffer As StringBuilder = If(isMaster, MasterBuffer, SlaveBuffer)
        Dim bufferLock As Object = If(isMaster, MasterLock, SlaveLock)

        Try
            ' ReadExisting returns whatever is already received, which may be part of a line or
            ' several lines at once.
            Dim data As String = port.ReadExisting()
            If String.IsNullOrEmpty(data) Then Exit Sub

            ' LogMessage runs inside this lock but only queues each line for the UI thread, so
            ' lines reach the log in the order they were received.
            SyncLock bufferLock
                buffer.Append(data)
                Dim allData As String = buffer.ToString()

                ' Ищем конец строки (\r\n)
                Dim terminator As String = vbCrLf
                ' Example: the buffer holds "O" and the chunk is "K\r\n\r\nERR", giving
                ' "OK\r\n\r\nERR". The first pass logs "OK", the second finds an empty line and
                ' skips it, and the loop ends with "ERR" kept for the next event. A CR arriving
                ' alone at a chunk's end also waits until its LF comes.
                While allData.Contains(terminator)
                    Dim index As Integer = allData.IndexOf(terminator)
                    Dim line As String = allData.Substring(0, index)

                    ' Логируем только не пустые строки
                    If Not String.IsNullOrWhiteSpace(line) Then
                        LogMessage(port.Role, line)
                    End If

                    ' Удаляем обработанную строку из буфера
                    allData = allData.Substring(index + terminator.Length)
                End While

                ' Сохраняем остаток (неполную строку)
                buffer.Clear()
                ' The buffer is rebuilt from the unmatched tail only.
                buffer.Append(allData)
            End SyncLock
        Catch ex As Exception
            ' ReadExisting failures land here before anything is appended, so the buffer keeps its
            ' old contents.
            LogMessage(port.Role, $"Ошибка чтения {port.Role}: {ex.Message}")
        End Try
    End Sub

    ' === ОТПРАВКА КОМАНД ===
    Private Sub SendCommand(role As SerialPortWithRole.Roles, port As SerialPortWithRole, command As String)
        ' Every command button comes through here. A missing or closed port is reported in that
        ' role's log and nothing is sent.
        If port Is Nothing OrElse Not port.IsOpen Then
            LogMessage(role, "Порт не открыт! Сначала нажмите 'Подключить'.")
            Exit Sub
        End If

        Try
            ' Surrounding spaces are trimmed and CR LF appended, so " AT+NAME? " goes out as
            ' "AT+NAME?\r\n"; blank text still sends a bare CR LF.
            Dim fullCommand As String = command.Trim() & vbCrLf
            port.Write(fullCommand)
            ' Logging comes after Write, so only text written without an exception appears as
            ' sent.
            LogMessage(role, command.Trim(), True) ' Логируем отправленную команду (TX)
        Catch ex As Exception
            LogMessage(role, $"Ошибка отправки: {ex.Message}")
        End Try
    End Sub

    Private Sub BtnMasterVersion_Click(sender As Object, e As RoutedEventArgs)
        ' Each fixed button sends one literal command to the master port; its reply appears only
        ' in the master log.
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+VERSION?")
    End Sub

    Private Sub BtnMasterState_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+STATE?")
    End Sub

    Private Sub BtnMasterRole_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+ROLE=1")
    End Sub

    Private Sub BtnMasterRoleAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+ROLE?")
    End Sub


    Private Sub BtnMasterCmode0_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+CMODE=0")
    End Sub

    Private Sub BtnMasterCmode1_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+CMODE=1")
    End Sub


    Private Sub BtnMasterCmodeAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+CMODE?")
    End Sub


    Private Sub BtnMasterOrgl_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+ORGL")
    End Sub

    Private Sub BtnMasterReset_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+RESET")
    End Sub

    ''' <summary>
    ''' Colons in the typed address become commas, so "1234:56:789abc" is sent as
    ''' "AT+BIND=1234,56,789abc", and text already using commas passes through unchanged. A blank
    ''' field is reported and nothing is sent.
    ''' </summary>
    Private Sub BtnMasterBind_Click(sender As Object, e As RoutedEventArgs)
        ' Получаем MAC-адрес из txtMasterBind
        Dim mac As String = txtMasterBind.Text.Trim().Replace(":"c, ","c)

        If String.IsNullOrEmpty(mac) Then
            LogMessage(SerialPortWithRole.Roles.Master, "Введите MAC-адрес для привязки!")
            Exit Sub
        End If

        ' Отправляем команду привязки
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, $"AT+BIND={mac}")
    End Sub


    Private Sub BtnMasterBindAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+BIND?")
    End Sub

    Private Sub BtnMasterCustom_Click(sender As Object, e As RoutedEventArgs)
        ' Apart from trimming, the custom text is sent as typed, so the user supplies the whole
        ' command including the AT prefix.
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, txtMasterCustom.Text)
    End Sub

    Private Sub BtnMasterUartAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+UART?")
    End Sub

    Private Sub BtnMasterUart_Click(sender As Object, e As RoutedEventArgs)
        ' The text box content is inserted verbatim after "AT+UART=", with no check of its format.
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, $"AT+UART={txtMasterUart.Text}")
    End Sub

    Private Sub BtnMasterPswdAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+PSWD?")
    End Sub

    Private Sub BtnMasterPswd_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+PSWD=" & txtMasterPswd.Text)
    End Sub

    Private Sub BtnMasterNameAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+NAME?")
    End Sub


    Private Sub BtnMasterName_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Master, MasterPort, "AT+NAME=" & txtMasterName.Text)
    End Sub


    Private Sub BtnSlaveVersion_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+VERSION?")
    End Sub

    Private Sub BtnSlaveState_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+STATE?")
    End Sub

    Private Sub BtnSlaveRole_Click(sender As Object, e As RoutedEventArgs)
        ' The slave pane sends ROLE=0, where the master pane sends ROLE=1.
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+ROLE=0")
    End Sub

    Private Sub BtnSlaveRoleAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+ROLE?")
    End Sub

    Private Sub BtnSlaveAddr_Click(sender As Object, e As RoutedEventArgs)
        ' The address query exists only on the slave pane.
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+ADDR?")
    End Sub

    Private Sub BtnSlaveOrgl_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+ORGL")
    End Sub

    Private Sub BtnSlaveReset_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+RESET")
    End Sub

    Private Sub BtnSlaveCustom_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, txtSlaveCustom.Text)
    End Sub

    Private Sub BtnSlaveUart_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, $"AT+UART={txtSlaveUart.Text}")
    End Sub

    Private Sub BtnSlaveUartAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+UART?")
    End Sub


    ''' <summary>
    ''' Rescans the ports each time a port list opens, so adapters plugged in after start appear.
    ''' The combo's Tag must equal a Roles member name ("Master" or "Slave" in the markup) or
    ''' Enum.Parse throws. After the refill, the selection returns to the saved name or the first
    ''' port, not to what was picked before opening.
    ''' </summary>
    Private Sub cmbPort_DropDownOpened(sender As Object, e As EventArgs)
        Dim cmbPort As ComboBox = CType(sender, ComboBox)
        If cmbPort Is Nothing Then Exit Sub

        Dim role As SerialPortWithRole.Roles = CType([Enum].Parse(GetType(SerialPortWithRole.Roles), cmbPort.Tag.ToString()), SerialPortWithRole.Roles)

        If role = SerialPortWithRole.Roles.Master Then
            With cmbMasterPort
                .Items.Clear()
                Dim ports As String() = SerialPort.GetPortNames()

                For Each port In ports
                    .Items.Add(port)
                Next

                If .Items.Count > 0 Then
                    If .Items.Contains(My.Settings.MName) Then
                        .SelectedValue = My.Settings.MName
                    Else
                        .SelectedIndex = 0
                    End If
                End If
            End With
        ElseIf role = SerialPortWithRole.Roles.Slave Then
            With cmbSlavePort
                .Items.Clear()
                Dim ports As String() = SerialPort.GetPortNames()

                For Each port In ports
                    .Items.Add(port)
                Next

                If .Items.Count > 0 Then
                    If .Items.Contains(My.Settings.SName) Then
                        .SelectedValue = My.Settings.SName
                    Else
                        .SelectedIndex = 0
                    End If
                End If
            End With
        End If
    End Sub

    Private Sub BtnSlavePswdAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+PSWD?")
    End Sub


    Private Sub BtnSlavePswd_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, $"AT+PSWD={txtSlavePswd.Text}")
    End Sub


    ''' <summary>
    ''' Handlers are detached before Close so they are no longer invoked while the window shuts
    ''' down. Each port has its own Try, so a failure on the master still lets the slave close.
    ''' Nothing is saved here because settings were written at connect time.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try
            If MasterPort IsNot Nothing Then
                RemoveHandler MasterPort.DataReceived, AddressOf Port_DataReceived
                RemoveHandler MasterPort.PortDisconnected, AddressOf Port_Disconnected
                MasterPort.Close()
            End If
        Catch ex As Exception
            ' Игнорируем ошибки при закрытии
        End Try

        Try
            If SlavePort IsNot Nothing Then
                RemoveHandler SlavePort.DataReceived, AddressOf Port_DataReceived
                RemoveHandler SlavePort.PortDisconnected, AddressOf Port_Disconnected
                SlavePort.Close()
            End If
        Catch ex As Exception
            ' Игнорируем ошибки при закрытии
        End Try
    End Sub

    Private Sub BtnSlaveNameAsk_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, "AT+NAME?")
    End Sub

    Private Sub BtnSlaveName_Click(sender As Object, e As RoutedEventArgs)
        SendCommand(SerialPortWithRole.Roles.Slave, SlavePort, $"AT+NAME={txtSlaveName.Text}")
    End Sub


    ''' <summary>
    ''' ShowDialog blocks this window until the help window closes.
    ''' </summary>
    Private Sub OpenHelp(sender As Object, e As RoutedEventArgs)
        Dim helpDialog = New HelpWindow()
        helpDialog.ShowDialog()
    End Sub


    ''' <summary>
    ''' The PDF is extracted once to a fixed temp file name, and later calls reuse that file while
    ''' it exists, so a changed resource is not written out again until the file is deleted. The
    ''' first manifest resource whose name ends in ".pdf" is used, and with none the method returns
    ''' without a message. UseShellExecute hands the file to the program the system associates with
    ''' it, and any error is shown in a message box.
    ''' </summary>
    Private Sub ShowCommands(sender As Object, e As RoutedEventArgs)
        Try
            ' Путь для временного файла
            Dim tempPath As String = Path.Combine(Path.GetTempPath(), "bt_at_commands.pdf")

            ' Если файл не существует, создаём его
            If Not File.Exists(tempPath) Then
                ' Получаем текущую сборку
                Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly()
                ' Автоматически ищем ресурс по расширению
                Dim resourceName As String = currentAssembly.GetManifestResourceNames().
                    FirstOrDefault(Function(n) n.EndsWith(".pdf"))
                If resourceName Is Nothing Then Exit Sub
                Dim pdfBytes As Byte()

                Using resourceStream As Stream = currentAssembly.GetManifestResourceStream(resourceName)
                    Using reader As New BinaryReader(resourceStream)
                        ' The whole resource is read in one call using the stream's length.
                        pdfBytes = reader.ReadBytes(CInt(resourceStream.Length))
                    End Using
                End Using

                ' Сохраняем во временный файл
                File.WriteAllBytes(tempPath, pdfBytes)
            End If

            ' Запускаем PDF-ридер
            Dim psi As New ProcessStartInfo With {
                .FileName = tempPath,
                .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Ошибка", MessageBoxButton.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when ApplicationCommands.Print executes, as set in the window's CommandBindings, and
    ''' opens the modal about window.
    ''' </summary>
    Private Sub ShowAbout_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim aboutDialog = New AboutWindow()
        aboutDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' While the custom text box has focus, its send button is the default button, so Enter sends
    ''' the command. The matching LostFocus handler turns this off, so Enter elsewhere sends
    ''' nothing.
    ''' </summary>
    Private Sub txtMasterCustom_GotFocus(sender As Object, e As RoutedEventArgs)
        btnSendCustomMaster.IsDefault = True
    End Sub

    ''' <summary>
    ''' The same Enter-to-send behavior for the slave pane.
    ''' </summary>
    Private Sub txtSlaveCustom_GotFocus(sender As Object, e As RoutedEventArgs)
        btnSendCustomSlave.IsDefault = True
    End Sub

    Private Sub txtMasterCustom_LostFocus(sender As Object, e As RoutedEventArgs)
        btnSendCustomMaster.IsDefault = False
    End Sub

    Private Sub txtSlaveCustom_LostFocus(sender As Object, e As RoutedEventArgs)
        btnSendCustomSlave.IsDefault = False
    End Sub

End Class
