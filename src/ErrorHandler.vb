Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Module ErrorHandler


    ''' <summary>
    ''' Shows Msg in a message box, sets Res to a JSON failure object and appends a dated block to
    ''' the log file; when isError is True it also adds the form and procedure names and may launch
    ''' an alert program.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal Msg As String, Optional ByVal isError As Boolean = False, _
                             Optional ByVal Formname As String = "", Optional ByVal methodname As String = "", _
                             Optional ByVal stoprun As Boolean = False)
        Try
            ' JsonConvert.ToString quotes and escapes the text, so the message stays a valid JSON
            ' string even with quotes or line breaks; an empty Formname gives " : Msg".
            Res = "{""status"":""failed"",""message"":" & Newtonsoft.Json.JsonConvert.ToString(Formname & " : " & Msg) & "}"
            Dim assemblyName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim logPath As String
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
                ' The log path comes from a value under the current-user registry key; if the key
                ' is absent, regKey is Nothing and the exception is handled by the Catch below.
                logPath = regKey.GetValue("RPOS7PATH") & "\Binn\mpesa\logs\" & assemblyName & "_log.txt"
            End Using
            Dim _info As New System.IO.FileInfo(logPath)
            ' Creates the folder if it does not exist yet; the call does nothing when the folder
            ' already exists.
            _info.Directory.Create()
            MsgBox(Msg)
            ' FileMode.Append creates the file when it is missing and positions writes at its end,
            ' so earlier entries are kept.
            Using w As StreamWriter = New StreamWriter(File.Open(logPath, FileMode.Append, FileAccess.Write))
                Dim exceptionMsg As New StringBuilder        ' append time date exception message
                exceptionMsg.AppendLine("Date : " & My.Computer.Clock.LocalTime.ToString)
                If isError Then
                    exceptionMsg.AppendLine("Form/Module :" & Formname & vbNewLine & _
                                            "Procedure/Function : " & methodname)
                End If
                exceptionMsg.AppendLine(Msg)
                exceptionMsg.AppendLine("*********************************************************")
                exceptionMsg.AppendLine()
                w.WriteLine(exceptionMsg.ToString())
            End Using

            If isError Then
                If IO.File.Exists(Application.StartupPath & "\showAlert.exe") Then
                    ' Both arguments are wrapped in double quotes so each reaches the alert
                    ' program as one command-line argument even when it contains spaces.
                    Msg = """" & Msg & """"
                    assemblyName = """" & assemblyName & """"
                    Shell("""" & Application.StartupPath & "\showAlert.exe"" " & Msg & " " & assemblyName & " 1 1", AppWinStyle.MinimizedFocus)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & Msg)
        End Try
    End Sub

End Module
