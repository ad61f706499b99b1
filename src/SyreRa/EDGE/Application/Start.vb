Imports System.Threading
Imports System.Windows.Forms
Imports SyreRa.Common.Resources
Imports log4net
Imports System.IO
Imports System.Reflection

Namespace SyreRa.EDGE.Application
Public Class Start

    Private WithEvents _App As Form
    Private Shared ReadOnly _Log As ILog = SyreRa.Common.log4net.GetLogger(GetType(Start))

    Public Sub ExceptionHandler(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        Try
            ' Use our standard exception handler
            SyreRa.Common.Message.Show(e.Exception)
        Catch ex As Exception
            ' If showing the error fails too, exit instead of leaving the failure unreported.
            System.Windows.Forms.Application.Exit()
        End Try
    End Sub

    Public Sub Run()
        Try
            ' Wire up to catch uncaught exceptions on Main Thread
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf ExceptionHandler

            ' Make sure we use the correct culture
            ImpersonateCulture()

            Impl()
        Catch ex As Exception
            SyreRa.Common.Message.Show(ex)
        End Try
    End Sub

    Private Sub Impl()
        Try
            ' Look for an .update file beside the application which will contain
            ' an updated EDGE library that we can load from.
            Dim basePath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim fileName As String = "SyreRa.EDGE.dll"
            Dim updateFileName As String = fileName & ".update"
            Dim execPath As String = Path.Combine(basePath, fileName)
            Dim updatePath As String = Path.Combine(basePath, updateFileName)

            If File.Exists(updatePath) Then
                ' An update file is present...
                Dim updateUs As Boolean = False
                If File.Exists(execPath) Then
                    ' Compare the checksums of the update and the installed file
                    Dim updSum As New SyreRa.Common.Utilities.Checksum(New FileInfo(updatePath))
                    Dim instSum As New SyreRa.Common.Utilities.Checksum(New FileInfo(execPath))
                    ' Case-insensitive, so checksum strings differing only in letter case count as
                    ' equal.
                    updateUs = (String.Compare(instSum.ToString, updSum.ToString, True) <> 0)
                Else
                    ' Always update when no installed version
                    updateUs = True
                End If
                If updateUs Then
                    ' Wait for file to become available
                    Dim maxTries As Integer = 10
                    Cursor.Current = Cursors.WaitCursor
                    For i As Integer = 0 To maxTries - 1
                        If Not SyreRa.Common.Utilities.File.IsInUse(execPath) Then
                            Exit For
                        End If
                        Thread.Sleep(500)
                    Next
                    Cursor.Current = Cursors.Default
                    ' If still in use then punt
                    If SyreRa.Common.Utilities.File.IsInUse(execPath) Then
                        MessageBox.Show(My.Resources.MSG_UnableToStart & vbCrLf & vbCrLf & fileName & " " & My.Resources.MSG_UpdateFailed & vbCrLf & vbCrLf & My.Resources.MSG_FileInUse)
                        Exit Sub
                    End If

                    ' OK! All clear, lets delete old file and move this one down
                    If File.Exists(execPath) Then
                        ' File.Copy without overwrite fails on an existing target, so the old file
                        ' goes first. The update file is kept, so later starts find equal
                        ' checksums and skip the copy.
                        File.Delete(execPath)
                    End If
                    File.Copy(updatePath, execPath)
                End If
            End If

            If Not File.Exists(execPath) Then
                MessageBox.Show(My.Resources.MSG_UnableToStart & vbCrLf & vbCrLf & fileName & " " & My.Resources.MSG_IsMissing)
                Exit Sub
            End If

            ' Load the app from our startup path...
            Dim asm As Assembly = Assembly.LoadFrom(execPath)
            Dim mainFormType As Type = Nothing
            For Each t As Type In asm.GetExportedTypes()
                ' Case-insensitive full-name match; the first matching exported type wins.
                If String.Compare(t.FullName, "syrera.edge.forms.main", True) = 0 Then
                    mainFormType = t
                    Exit For
                End If
            Next

            If mainFormType Is Nothing Then
                MessageBox.Show(My.Resources.MSG_UnableToStart & vbCrLf & vbCrLf & My.Resources.MSG_CannotFindMainForm & " " & fileName)
                Exit Sub
            End If

            ' Needs a public parameterless constructor; CType throws if the type is not a Form.
            _App = CType(asm.CreateInstance(mainFormType.FullName), Form)

            ' Start it up!
            System.Windows.Forms.Application.Run(_App)
        Catch ex As Exception
            SyreRa.Common.Message.Show(ex)
        End Try
    End Sub

End Class
End Namespace
