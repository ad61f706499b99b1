' Shows the files that need updating and lets the user start the update now or defer it. On load,
' the list is filled from the keys of FilesNeedsUpdate, so that property must be set before the
' form loads. The progress bar's maximum is set to the number of keys. Update Now disables both
' buttons and raises updateNow, while Update Later raises updateLater and closes the form.
' IncrementPogressbar moves the bar one step per call and shows the file name.
Imports System.IO
Imports SyreRa.Common
Imports log4net

Namespace SyreRa.EDGE.Application
Public Class AutoUpdateUI

    Private Shared ReadOnly _Log As ILog = SyreRa.Common.log4net.GetLogger(GetType(AutoUpdateUI))
    Public Event updateNow()
    Public Event updateLater()
    Public Property FilesNeedsUpdate As SortedList
    Public Property ForceUpdate As Boolean = False
    Public Property RemoteFolder As String

    Private Sub AutoUpdateUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim filename As String
        Dim displayName As String

        ' Trim off these characters when displaing the filename
        Dim trimCount As Integer = 0
        If Not String.IsNullOrEmpty(RemoteFolder) Then
            trimCount = RemoteFolder.Length
        End If

        For Each filekey As String In _FilesNeedsUpdate.Keys
            filename = CStr(filekey)
            If trimCount = 0 Then
                ' With no folder set, only the text after the last slash is shown; a key with no
                ' slash is shown whole, because LastIndexOf returns -1.
                displayName = filename.Substring(filename.LastIndexOf("/") + 1)
            Else
                ' The +1 skips the slash after the folder: for folder "upd" (length 3), the key
                ' "upd/bin/a.dll" becomes "bin/a.dll".
                displayName = filename.Substring(trimCount + 1)
                displayName = displayName.Replace("/", System.IO.Path.DirectorySeparatorChar)
            End If
            ' A key that is only the folder and its slash leaves an empty name, which is not
            ' listed.
            If Not displayName.Equals("") Then
                lstFilesneedsUpdate.Items.Add(displayName)
            End If
        Next
        ' This counts every key, including unlisted ones.
        Progressbar.Maximum = _FilesNeedsUpdate.Keys.Count
    End Sub

    Private Sub AutoUpdateUI_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        If ForceUpdate Then
            ' Posted from Shown so the form is visible, and its modal loop running, before the
            ' buttons lock and the update starts.
            BeginInvoke(New MethodInvoker(Sub() btnUpdateNow_Click(Me, Nothing)))
        End If
    End Sub

    Private Sub btnUpdateNow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateNow.Click
        btnUpdateNow.Enabled = False
        btnUpdateLater.Enabled = False
        RaiseEvent updateNow()
    End Sub

    Private Sub btnUpdateLater_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateLater.Click
        RaiseEvent updateLater()
        Me.Close()
    End Sub

    Public Sub IncrementPogressbar(ByVal filename As String)
        Progressbar.Increment(1)
        StatusBar.Text = filename.Substring(filename.LastIndexOf("\") + 1)
        StatusBar.Refresh()
    End Sub

    Private Sub lstFilesneedsUpdate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFilesneedsUpdate.SelectedIndexChanged
        ' Clearing the selection on every change keeps items from staying selected.
        lstFilesneedsUpdate.SelectedItems.Clear()
    End Sub

End Class
End Namespace
