Imports System.Net
Imports System.IO


Public Class mainForm

    ''' <summary>
    ''' BaseDir is the root that SetGlobals creates first. whereToSave and whereToUnpack start as
    ''' the same folder, but SetGlobals may point whereToSave at a folder derived from the registry.
    ''' </summary>
    Dim BaseDir As String = "c:\briviniakit\"
    Dim FileName As String = "u7.2.9.11.zip"
    Dim whatToDownload As String = "http://updates.example/downloads/"

    Dim whereToSave As String = BaseDir + "cd7.2.9.11\"
    Dim whereToUnpack As String = BaseDir + "cd7.2.9.11\"
    Dim whatToStart As String = "INSTALL.vbs"

    ''' <summary>
    ''' Byte offset to resume the download from. SetGlobals sets it to the size of any existing
    ''' local copy of the package, and the worker resets it to 0 when the server does not accept
    ''' byte ranges.
    ''' </summary>
    Dim whereYouWantToStart As Long = 0
    Dim bPacked As Boolean = True

    Dim oZip As Ionic.Zip.ZipFile
    ''' <summary>
    ''' Both delegates let the BackgroundWorker thread run DownloadComplete and ChangeTexts on the
    ''' form's UI thread through Me.Invoke.
    ''' </summary>
    Public Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)
    Public Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)

    Private currentDomain As AppDomain = AppDomain.CurrentDomain

    ''' <summary>
    ''' Runs on the UI thread at the end of every download path. It unpacks and launches only when
    ''' the download was not cancelled, and it closes the form either way.
    ''' </summary>
    Public Sub DownloadComplete(ByVal cancelled As Boolean)
        If Not cancelled Then
            UnpackAndExecuteDownloadedPackage()
        End If
        Me.Close()
    End Sub

    Private Sub UnpackAndExecuteDownloadedPackage()
        Try
            If bPacked Then

                ' The unpack folder is wiped only when it differs from the save folder, so the
                ' downloaded zip itself is never deleted here.
                If Directory.Exists(whereToUnpack) AndAlso whereToUnpack <> whereToSave Then
                    Directory.Delete(whereToUnpack, True)
                End If

                If System.IO.File.Exists(whereToSave & FileName) Then
                    oZip = New Ionic.Zip.ZipFile(whereToSave & FileName)
                    oZip.ExtractAll(whereToUnpack, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                    oZip.Dispose()
                End If
                startProcess(whereToUnpack, whatToStart)

            Else
                startProcess(whereToSave & FileName, whatToStart)

            End If
        Catch ex As Exception
            MessageBox.Show("Sa produs o eroare la despachetarea fisierelor. " & vbNewLine & "Reincercati descararea pachetului de upgrade." & vbNewLine & ex.Message, "Eroare", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On failure the downloaded file is deleted, so SetGlobals finds no file on the next
            ' run and starts again from offset 0 instead of resuming a bad archive.
            If oZip IsNot Nothing Then oZip.Dispose()
            If System.IO.File.Exists(whereToSave & FileName) Then
                System.IO.File.Delete(whereToSave & FileName)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sizes are shown in KB (bytes / 1024, two decimals), so a length of 2,048,000 shows as 2000
    ''' KB. A speed of -1 means no measurement yet.
    ''' </summary>
    Private Sub ChangeTexts(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
        Label1.Text = "Marime: " & (Math.Round(length / 1024, 2)).ToString & " KB"
        Label2.Text = "Descarcat " & (Math.Round(position / 1024, 2)).ToString & " KB din " & (Math.Round(length / 1024, 2)).ToString & "KB (" & percent & "%)"
        If speed = -1 Then
            Label3.Text = "Viteza: calculez..."
        Else
            Label3.Text = "Viteza: " & (Math.Round(speed / 1024, 2)).ToString & " KB/s"
        End If

        ProgressBar1.Value = percent
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim HttpRequest As HttpWebRequest
        Dim HttpResponse As HttpWebResponse
        Dim myStream As FileStream = Nothing
        Try
            ' The first request only checks the server's size. If it equals the local file length,
            ' the package is already complete and the worker goes straight to unpacking.
            HttpRequest = HttpWebRequest.Create(whatToDownload & FileName)
            HttpResponse = HttpRequest.GetResponse
            If HttpResponse.ContentLength = whereYouWantToStart Then
                HttpResponse.Close()
                Dim safe As New DownloadCompleteSafe(AddressOf DownloadComplete)
                Me.Invoke(safe, New [Object]() {False})
                Exit Sub
            End If

            ' A fresh request is built because the one above has already produced its response,
            ' and the range must be set before GetResponse.
            HttpRequest = HttpWebRequest.Create(whatToDownload & FileName)

            ' Without "Accept-Ranges: bytes" the transfer restarts from 0, which also makes the
            ' file open below in Create mode and truncate the partial copy.
            If HttpResponse.Headers("Accept-Ranges") <> "bytes" Then
                whereYouWantToStart = 0
            End If
            HttpResponse.Close()

            HttpRequest.AddRange(Convert.ToInt32(whereYouWantToStart))
            HttpResponse = HttpRequest.GetResponse
        Catch ex As Exception
            ' If connecting fails, the user may still continue. Yes calls DownloadComplete(False),
            ' which unpacks whatever local file exists, and No ends as cancelled.
            MessageBox.Show("Sa produs o eroare in descarcarea fisierului. Cauzele posibile:" & vbNewLine & "1) Fisierul nu exista pe server" & vbNewLine & "2) Serverul nu raspunde" & vbNewLine & ex.Message, "Eroare", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Dim safe3 As New DownloadCompleteSafe(AddressOf DownloadComplete)
            Dim answ As MsgBoxResult = MsgBox("Doriti sa incercati continuarea procesului de upgrade?", MsgBoxStyle.YesNo)
            If answ = MsgBoxResult.Yes Then
                Me.Invoke(safe3, New [Object]() {False})
            Else
                Me.Invoke(safe3, New [Object]() {True})
            End If
            Exit Sub
        End Try

        Try
            ' A ranged response reports only the remaining bytes, so the offset is added back.
            ' With an offset of 1,000,000 and 4,000,000 remaining, length is 5,000,000 and the
            ' first percent is 20.
            Dim length As Long = HttpResponse.ContentLength + whereYouWantToStart
            Dim position As Long = whereYouWantToStart
            Dim safe2 As New ChangeTextsSafe(AddressOf ChangeTexts)
            Dim safe As DownloadCompleteSafe
            Dim percent As Short = Math.Round((((position * 100) / length)))
            Me.Invoke(safe2, New [Object]() {length, position, percent, 0})

            If whereYouWantToStart > 0 Then
                ' When resuming, the existing file is reopened and positioned at the offset so
                ' that new bytes follow the ones already saved.
                myStream = New FileStream(whereToSave & FileName, FileMode.Open)
                myStream.Position = Convert.ToInt32(whereYouWantToStart)
            Else
                myStream = New FileStream(whereToSave & FileName, FileMode.Create)
            End If

            Dim Timer As New Stopwatch
            Dim Speed As Double = -1
            Dim TimerCounter As Integer = 0
            Dim TimerBytes As Long = 0
            While True
                ' Cancellation is checked once per 4096-byte block. btnCancel_Click only raises
                ' the flag.
                If BackgroundWorker1.CancellationPending Then
                    Exit While
                End If

                Timer.Start()

                Dim buffer(4095) As Byte
                Dim sizereaded As Integer = HttpResponse.GetResponseStream.Read(buffer, 0, buffer.Length)

                position += sizereaded
                percent = Math.Round((((position * 100) / length)))
                ' Progress is reported before the end-of-stream check, so the final 100% is shown
                ' before the loop exits.
                Me.Invoke(safe2, New [Object]() {length, position, percent, Speed})

                If sizereaded = 0 Then
                    Exit While
                End If

                myStream.Write(buffer, 0, sizereaded)

                ' The stopwatch accumulates time across five blocks before a speed is computed.
                ' For example, 5 x 4096 = 20,480 bytes in 0.5 s gives 40,960 B/s, which displays
                ' as 40 KB/s.
                Timer.Stop()
                TimerCounter += 1
                TimerBytes += sizereaded
                If TimerCounter >= 5 Then
                    Speed = TimerBytes / Timer.Elapsed.TotalSeconds
                    Timer.Reset()
                    TimerCounter = 0
                    TimerBytes = 0
                End If
            End While

            HttpResponse.GetResponseStream.Close()
            myStream.Close()

            ' A cancelled download keeps its partial file, so the next run resumes from its
            ' length.
            If BackgroundWorker1.CancellationPending Then
                safe = New DownloadCompleteSafe(AddressOf DownloadComplete)
                Me.Invoke(safe, New [Object]() {True})
            Else
                safe = New DownloadCompleteSafe(AddressOf DownloadComplete)
                Me.Invoke(safe, New [Object]() {False})
            End If

        Catch ex As Exception
            ' A mid-transfer error also finishes as cancelled, so nothing is unpacked and the
            ' partial file stays for resuming.
            If myStream IsNot Nothing Then myStream.Close()
            HttpResponse.Close()
            MsgBox("Sa produs o eroare in timpul descarcarii. " & ex.Message, MsgBoxStyle.Exclamation, "Eroare")
            Me.Invoke(New DownloadCompleteSafe(AddressOf DownloadComplete), New [Object]() {True})
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        BackgroundWorker1.CancelAsync()
    End Sub

    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The admin check runs before anything else. On failure the form closes without starting
        ' the worker.
        If Not isAdministrator() Then
            MsgBox("Programul trebuie rulat de un utilizator care apartine grupului Administrators!", MsgBoxStyle.Critical)
            Me.Close()
            Exit Sub
        End If

        ' The resolve handler is attached before SetGlobals starts the worker, so the Ionic.Zip
        ' assembly can be supplied from resources when unpacking needs it.
        AddHandler currentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
        SetGlobals()

    End Sub

    Private Sub startProcess(ByVal Path As String, ByVal fileName As String)
        Try
            Dim p As New Process
            ' The script is given without a folder, so the working directory set here decides
            ' where it is found. For a zip package this is the extraction folder.
            p.StartInfo.WorkingDirectory = Path
            p.StartInfo.FileName = fileName
            p.Start()
        Catch ex As Exception
            MessageBox.Show("Sa produs o eroare la lansarea procesului de upgrade. " & vbNewLine & ex.Message, "Eroare", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads SourceDB from the brivinia3 ODBC entry and, if that file exists, strips the file name
    ''' and one more folder. For example, C:\a\b\db.fdb becomes C:\a\ with a trailing backslash so
    ''' FileName can be appended directly. A missing key, a missing file or any error gives "".
    ''' </summary>
    Private Function getSGDBPATH() As String
        Dim sdbp As String = ""
        Try
            Dim regPath As String = "SOFTWARE\ODBC\ODBC.INI\brivinia3"
            Dim regKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(regPath)
            If Not IsNothing(regKey) Then
                sdbp = regKey.GetValue("SourceDB")
                If System.IO.File.Exists(sdbp) Then
                    sdbp = sdbp.Substring(0, sdbp.LastIndexOf("\"))
                    sdbp = sdbp.Substring(0, sdbp.LastIndexOf("\") + 1)
                Else
                    sdbp = ""
                End If
            End If
        Catch ex As Exception
            sdbp = ""
        End Try
        Return sdbp
    End Function

    ''' <summary>
    ''' Prepares the folders, computes the resume offset from the size of any existing package file,
    ''' and only then starts the worker, which reads these fields.
    ''' </summary>
    Private Sub SetGlobals()
        Try
            If Not Directory.Exists(BaseDir) Then
                Directory.CreateDirectory(BaseDir)
            End If

            Dim sdbp = getSGDBPATH()
            If Not String.IsNullOrEmpty(sdbp) Then
                whereToSave = sdbp
            End If
            If Not Directory.Exists(whereToSave) Then
                Directory.CreateDirectory(whereToSave)
            End If

            If Not Directory.Exists(whereToUnpack) Then
                Directory.CreateDirectory(whereToUnpack)
            End If


            If System.IO.File.Exists(whereToSave & FileName) Then
                whereYouWantToStart = My.Computer.FileSystem.GetFileInfo(whereToSave & FileName).Length
            Else
                whereYouWantToStart = 0
            End If

            btnCancel.Enabled = True
            BackgroundWorker1.RunWorkerAsync()

        Catch ex As Exception
            MessageBox.Show("Sa produs o eroare la crearea directoarelor. " & vbNewLine & ex.Message, "Eroare", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Ignores args.Name and answers every failed resolution in the domain with the embedded
    ''' Ionic.Zip.Reduced.dll, whose resource name is prefixed by this assembly's name.
    ''' </summary>
    Private Shared Function MyResolveEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        Try
            Dim thisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim assemblyBytes() As Byte = Nothing

            Dim keyname As String = thisAssembly.GetName().Name

            Dim input As IO.Stream = thisAssembly.GetManifestResourceStream(keyname & ".Ionic.Zip.Reduced.dll")
            Dim bytesRead As Integer = 0
            Dim fileLen As Integer = 0
            Dim buff As Byte() = New Byte(1024) {}

            ' The first pass only counts the resource's bytes so that the array below has the
            ' exact size. The stream is then rewound and read again into it.
            Do
                bytesRead = input.Read(buff, 0, buff.Length)
                fileLen += bytesRead
            Loop While bytesRead > 0

            assemblyBytes = New Byte(fileLen - 1) {}
            input.Seek(0, IO.SeekOrigin.Begin)
            input.Read(assemblyBytes, 0, assemblyBytes.Length)
            input.Close()

            Return System.Reflection.Assembly.Load(assemblyBytes)
        Catch ex As Exception
            ' Returning Nothing leaves the resolution failed, so the code that needed the assembly
            ' gets the load error.
            MsgBox("Programul nu poate sa ruleze in acest context.", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    Private Function isAdministrator() As Boolean
        Try
            ' The role is checked by the group name "Administrators", and any exception counts as
            ' not an administrator.
            If My.User.IsAuthenticated = True AndAlso My.User.IsInRole("Administrators") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
