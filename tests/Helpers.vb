Imports System.IO.Packaging
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports O400ConfigWizard

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the forms on one UI thread with a message loop, as the program does, and reaches Form1's
''' private members by reflection.
''' </summary>
Friend Module Ui
    Private m_Invoker As Control
    Private ReadOnly m_Lock As New Object

    Private Function Invoker() As Control
        SyncLock m_Lock
            If m_Invoker Is Nothing Then
                Dim evtReady As New ManualResetEvent(False)
                Dim thrUi As New Thread(Sub()
                                            m_Invoker = New Control()
                                            m_Invoker.CreateControl()
                                            evtReady.Set()
                                            Application.Run()
                                        End Sub)
                thrUi.IsBackground = True
                thrUi.SetApartmentState(ApartmentState.STA)
                thrUi.Start()
                evtReady.WaitOne()
            End If
            Return m_Invoker
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs the action on the UI thread and fails when it takes longer than the limit.
    ''' </summary>
    Public Sub Run(ByVal action As Action, Optional ByVal intSeconds As Integer = 30)
        Dim objResult As IAsyncResult = Invoker().BeginInvoke(action)
        Assert.True(objResult.AsyncWaitHandle.WaitOne(intSeconds * 1000), "Timed out after " & intSeconds & " s")
        Invoker().EndInvoke(objResult)
    End Sub

    ''' <summary>
    ''' A Form1 as the program shows it; its Load handlers have run.
    ''' </summary>
    Public Function ShownForm() As Form1
        Dim frmForm As New Form1()
        frmForm.Show()
        Application.DoEvents()
        Return frmForm
    End Function

    ''' <summary>
    ''' Reads a private field, or a control that the designer declares WithEvents (a property).
    ''' </summary>
    Public Function GetField(ByVal objTarget As Object, ByVal strName As String) As Object
        Dim objProperty As PropertyInfo = objTarget.GetType().GetProperty(strName, BindingFlags.NonPublic Or BindingFlags.Instance)
        If objProperty IsNot Nothing Then Return objProperty.GetValue(objTarget)
        Return objTarget.GetType().GetField(strName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objTarget)
    End Function

    Public Sub SetField(ByVal objTarget As Object, ByVal strName As String, ByVal objValue As Object)
        objTarget.GetType().GetField(strName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(objTarget, objValue)
    End Sub

    ''' <summary>
    ''' Calls a private method of Form1, or a private shared one when objTarget is a Type.
    ''' </summary>
    Public Function CallPrivate(ByVal objTarget As Object, ByVal strName As String, ByVal ParamArray args() As Object) As Object
        Dim typTarget As Type = If(TypeOf objTarget Is Type, DirectCast(objTarget, Type), objTarget.GetType())
        Dim objMethod As MethodInfo = typTarget.GetMethod(strName, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
        Try
            Return objMethod.Invoke(If(TypeOf objTarget Is Type, Nothing, objTarget), args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Pumps the UI thread's messages until the condition holds, failing after the limit.
    ''' </summary>
    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal intSeconds As Integer)
        Dim datLimit As DateTime = DateTime.Now.AddSeconds(intSeconds)
        Do Until condition()
            Assert.True(DateTime.Now < datLimit, "Timed out after " & intSeconds & " s")
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    Public Function ControlText(ByVal frmForm As Form1, ByVal strName As String) As String
        Return DirectCast(GetField(frmForm, strName), Control).Text
    End Function
End Module

''' <summary>
''' Makes the files the wizard reads: packages, and settings or language-strings tables encrypted as
''' CryptoXML.XMLEncryptor reads them.
''' </summary>
Friend Module TestFiles
    Public Function NewFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "o400test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>
    ''' A package with one part for each name, holding the given bytes.
    ''' </summary>
    Public Function MakePackage(ByVal strPath As String, ByVal parts As Dictionary(Of String, Byte())) As String
        Using pkgPackage As Package = Package.Open(strPath, FileMode.Create)
            For Each kvpPart In parts
                Dim objPart As PackagePart = pkgPackage.CreatePart(PackUriHelper.CreatePartUri(New Uri(kvpPart.Key, UriKind.Relative)), "application/octet-stream")
                Using stmPart As Stream = objPart.GetStream()
                    stmPart.Write(kvpPart.Value, 0, kvpPart.Value.Length)
                End Using
            Next
        End Using
        Return strPath
    End Function

    Public Function SettingsTable(ByVal ParamArray rows()() As Object) As DataSet
        Return Table(New String() {PlusOBDCom.STR_SETTINGS, PlusOBDCom.STR_VALUE}, rows)
    End Function

    Public Function TextsTable(ByVal ParamArray rows()() As Object) As DataSet
        Return Table(New String() {PlusOBDCom.STR_LANGUAGE, PlusOBDCom.STR_BUTTON_ID, PlusOBDCom.STR_BUTTON_STRING}, rows)
    End Function

    Private Function Table(ByVal strColumns() As String, ByVal rows()() As Object) As DataSet
        Dim dsData As New DataSet("Data")
        Dim tblData As DataTable = dsData.Tables.Add("Row")
        For Each strColumn As String In strColumns
            tblData.Columns.Add(strColumn)
        Next
        For Each objRow() As Object In rows
            tblData.Rows.Add(objRow)
        Next
        Return dsData
    End Function

    ''' <summary>
    ''' The bytes of the table, encrypted with the key name and password that Form1 gives the
    ''' XMLEncryptor for settings ("SETTINGS") or language strings ("TEXT").
    ''' </summary>
    Public Function Encrypted(ByVal dsData As DataSet, ByVal strKind As String) As Byte()
        Dim stmXml As New MemoryStream()
        dsData.WriteXml(stmXml)
        Using objKey As New Rfc2898DeriveBytes("<" & strKind & "_PASSWORD>", System.Text.Encoding.UTF8.GetBytes("<" & strKind & "_KEY_NAME>"), 1000),
              objAes As Aes = Aes.Create()
            objAes.Key = objKey.GetBytes(32)
            objAes.IV = objKey.GetBytes(16)
            Return objAes.CreateEncryptor().TransformFinalBlock(stmXml.ToArray(), 0, CInt(stmXml.Length))
        End Using
    End Function
End Module

''' <summary>
''' The O400 device stand-in, started once for the tests on a free port that the FTDI driver
''' stand-in is pointed at; its printed lines are kept.
''' </summary>
Friend Module Device
    Private m_Process As Process
    Private ReadOnly m_Lines As New List(Of String)

    Public Sub Start()
        SyncLock m_Lines
            If m_Process IsNot Nothing Then Return
            Dim lsnFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            lsnFree.Start()
            Environment.SetEnvironmentVariable("O400_DEVICE_PORT", CStr(DirectCast(lsnFree.LocalEndpoint, Net.IPEndPoint).Port))
            lsnFree.Stop()
            Dim strExe As String = Path.Combine(Path.GetDirectoryName(GetType(Device).Assembly.Location), "..", "..", "..", "..", "stubs", "O400Device", "bin", "Debug", "net48", "O400Device.exe")
            Dim psiDevice As New ProcessStartInfo("mono", """" & strExe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            m_Process = Process.Start(psiDevice)
            AddHandler m_Process.OutputDataReceived, Sub(sender, e)
                                                          If e.Data Is Nothing Then Return
                                                          SyncLock m_Lines
                                                              m_Lines.Add(e.Data)
                                                          End SyncLock
                                                      End Sub
            m_Process.BeginOutputReadLine()
            ' The tests run in an AppDomain of the runner's, which unloads before the process exits.
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(sender, e) m_Process.Kill()
        End SyncLock
        Assert.True(SpinWait.SpinUntil(Function() Lines(0).Any(Function(l) l.Contains("listening")), 10000), "The device stand-in did not start")
    End Sub

    ''' <summary>
    ''' How many lines the device has printed so far.
    ''' </summary>
    Public Function Mark() As Integer
        SyncLock m_Lines
            Return m_Lines.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' The lines printed since the mark.
    ''' </summary>
    Public Function Lines(ByVal intMark As Integer) As List(Of String)
        SyncLock m_Lines
            Return m_Lines.GetRange(intMark, m_Lines.Count - intMark)
        End SyncLock
    End Function
End Module

''' <summary>
''' A peer that the FTDI driver stand-in reaches instead of the device stand-in while it is in use:
''' every connection runs the given conversation.
''' </summary>
Friend Class FakeDevice
    Implements IDisposable

    Private ReadOnly m_Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly m_strOldPort As String = Environment.GetEnvironmentVariable("O400_DEVICE_PORT")

    Public Sub New(ByVal conversation As Action(Of Net.Sockets.NetworkStream))
        m_Listener.Start()
        Environment.SetEnvironmentVariable("O400_DEVICE_PORT", CStr(DirectCast(m_Listener.LocalEndpoint, Net.IPEndPoint).Port))
        Dim thrAccept As New Thread(Sub()
                                        Try
                                            Do
                                                Dim tcpLink = m_Listener.AcceptTcpClient()
                                                tcpLink.NoDelay = True
                                                Dim thrLink As New Thread(Sub()
                                                                              Try
                                                                                  conversation(tcpLink.GetStream())
                                                                              Catch ex As Exception
                                                                              End Try
                                                                              tcpLink.Close()
                                                                          End Sub)
                                                thrLink.IsBackground = True
                                                thrLink.Start()
                                            Loop
                                        Catch ex As Net.Sockets.SocketException
                                        End Try
                                    End Sub)
        thrAccept.IsBackground = True
        thrAccept.Start()
    End Sub

    Public Shared Function ReadBytes(ByVal stmLink As Stream, ByVal intCount As Integer) As Byte()
        Dim bytData(intCount - 1) As Byte
        For i As Integer = 0 To intCount - 1
            Dim intByte As Integer = stmLink.ReadByte()
            If intByte < 0 Then Throw New EndOfStreamException()
            bytData(i) = CByte(intByte)
        Next
        Return bytData
    End Function

    ''' <summary>
    ''' Reads up to the next end byte and returns the frame from its last start byte on.
    ''' </summary>
    Public Shared Function ReadFrame(ByVal stmLink As Stream) As Byte()
        Dim lstFrame As New List(Of Byte)
        Do
            lstFrame.Add(ReadBytes(stmLink, 1)(0))
        Loop Until lstFrame.Last() = 3
        Return lstFrame.Skip(lstFrame.LastIndexOf(2)).ToArray()
    End Function

    ''' <summary>
    ''' A frame from the device to the PC that the program reads as the given module payload.
    ''' </summary>
    Public Shared Function ReplyFrame(ByVal bytAnswer() As Byte) As Byte()
        Return New PlusOBDCom.Message(New Byte() {7, 0, 0, 0, 0, 48, 0, 0, 0, 0}.Concat(bytAnswer).ToArray(), False).ToEscapedBytes()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Stop()
        Environment.SetEnvironmentVariable("O400_DEVICE_PORT", m_strOldPort)
    End Sub
End Class
