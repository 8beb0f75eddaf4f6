' Extracts an installer package embedded in the assembly to the temp folder and starts it, showing
' progress on the form. Load starts two threads: one extracts and launches, writing progress text
' to strStatus, and the other copies strStatus into Label1 until bolDone is set, then closes the
' form.
Imports System.IO
Public Class Form1
    Dim strStatus As String
    Dim bolDone As Boolean
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Show()
        Label1.Text = ""
        ' Both worker threads update Label1 or close the form directly, so the cross-thread check
        ' is turned off before they start.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim thrProgress As New System.Threading.Thread(AddressOf waitAndClose)
        thrProgress.Start()
        Dim thrMain As New System.Threading.Thread(AddressOf loadAndLaunch)
        thrMain.Start()
    End Sub
    Private Sub waitAndClose()
        ' Polls every 250 ms, so a status replaced within one interval is never shown.
        While bolDone = False
            System.Threading.Thread.Sleep(250)
            If strStatus <> Label1.Text Then
                Label1.Text = strStatus
            End If
        End While
        Me.Close()
    End Sub
    Private Sub loadAndLaunch()
        Try
            Dim strFileName, strNameSpace As String
            Dim assem As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            ' Text before the first dot of the first resource name is taken as the namespace, e.g.
            ' "Setup.a.msi" gives "Setup"; with no dot, Left gets -1 and throws into the Catch.
            strNameSpace = Microsoft.VisualBasic.Left(assem.GetManifestResourceNames(0), InStr(assem.GetManifestResourceNames(0), ".") - 1)
            If IsRunningOnWin64() Then
                strFileName = "ALROLOR(S) setupx64.msi"
            Else
                strFileName = "ALROLOR(S) setupx86.msi"
            End If
            strStatus = "Preparing to launch " & strFileName
            Dim strResourceName As String = strNameSpace & "." & strFileName
            Dim tmpPath As String = Path.GetTempPath()

            'Extract the embedded setup file and write it to a temp folder
            Using strmResource As Stream = assem.GetManifestResourceStream(strResourceName)
                If strmResource Is Nothing Then
                    Throw New FileNotFoundException("Setup package not found in the assembly", strResourceName)
                Else
                    strStatus = "Found " & strFileName
                    If File.Exists(tmpPath & strFileName) Then
                        strStatus = "Removing old setup package"
                        File.Delete(tmpPath & strFileName)
                        If File.Exists(tmpPath & strFileName) Then
                            strStatus = "Could not remove old setup package"
                            MsgBox("Could not remove old setup package" & vbNewLine & "Please remove manually and relaunch setup", vbExclamation, "Failed to start setup")
                            ' Skips extraction and launch but still reaches bolDone below.
                            Exit Try
                        End If
                    End If
                    Using reader As New BinaryReader(strmResource)
                        ' A stream longer than Integer range makes CInt throw into the Catch.
                        Dim arrBuffer() As Byte = reader.ReadBytes(CInt(strmResource.Length))
                        Using fs As New FileStream(tmpPath & strFileName, FileMode.Create)
                            strStatus = "Extracting setup package"
                            Using writer As New BinaryWriter(fs)
                                writer.Write(arrBuffer)
                            End Using
                        End Using
                    End Using
                End If
            End Using

            strStatus = "Launching setup"
            Dim proc As New Process()
            proc.StartInfo.FileName = tmpPath & strFileName
            proc.Start()
        Catch ex As Exception
            MsgBox("An error occurred while starting the setup." & vbNewLine & "Please use the .msi package instead", vbExclamation, "Failed to start setup")
        End Try
        ' Reached after success, Exit Try or a caught error, so the polling thread always closes
        ' the form.
        bolDone = True
    End Sub
    Private Function IsRunningOnWin64() As Boolean
        ' Size 8 means a 64-bit process, so a 32-bit process on 64-bit Windows picks x86.
        Return (IntPtr.Size = 8)
    End Function
End Class
