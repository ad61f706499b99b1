Imports System.Windows.Forms
Imports log4net.Appender
Imports SyreRa.EDGE.Application

''' <summary>
''' Starts the launcher in an application domain of its own, on a copy of its folder, and plays the
''' user: it notes each window that opens, clicks the given button of the update window and closes
''' message boxes and the main window.
''' </summary>
Public Class Robot
    Inherits MarshalByRefObject

    Private ReadOnly _Seen As New List(Of String)
    Private ReadOnly _Done As New HashSet(Of Form)
    Private _Log As MemoryAppender

    Public Shared Function Launch(folder As String, Optional button As String = "", Optional backup As Boolean? = Nothing) As List(Of String)
        Dim setup As New AppDomainSetup With {.ApplicationBase = folder, .ConfigurationFile = Path.Combine(folder, "App.exe.config")}
        Dim domain As AppDomain = AppDomain.CreateDomain("launcher", Nothing, setup)
        Try
            Dim other As Robot = CType(domain.CreateInstanceFromAndUnwrap(folder & "App.Tests.dll", GetType(Robot).FullName), Robot)
            Return other.Run(button, backup).ToList()
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    ''' <summary>A folder holding the launcher and the stand-in application.</summary>
    Public Shared Function NewFolder(Optional withApplication As Boolean = True) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(folder)
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim name As String = Path.GetFileName(file)
            If name.StartsWith("App.") OrElse name.StartsWith("System.") OrElse name.StartsWith("log4net") OrElse name = "SyreRa.Common.dll" OrElse (withApplication AndAlso name = "SyreRa.EDGE.dll") Then
                IO.File.Copy(file, folder & name)
            End If
        Next
        Return folder
    End Function

    ''' <summary>Writes the launcher's settings into its .config.</summary>
    Public Shared Sub Configure(folder As String, remoteFolder As String, Optional userName As String = "", Optional password As String = "", Optional force As Boolean = False, Optional lastUpdate As String = "1900-01-01 00:00:00")
        IO.File.WriteAllText(folder & "App.exe.config", String.Format("<configuration><appSettings><add key=""remoteFolder"" value=""{0}"" /><add key=""userName"" value=""{1}"" /><add key=""password"" value=""{2}"" />" &
            "<add key=""updateFrequency"" value=""1"" /><add key=""lastUpdate"" value=""{3}"" /><add key=""force"" value=""{4}"" /></appSettings></configuration>", remoteFolder, userName, password, lastUpdate, force))
    End Sub

    Public Function Run(button As String, backup As Boolean?) As String()
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub() Act(button, backup)
        timer.Start()
        AutoUpdate.Main()
        timer.Stop()
        _Seen.AddRange(_Log.GetEvents().Select(Function(e) "log: " & e.RenderedMessage))
        Return _Seen.ToArray()
    End Function

    Private Sub Act(button As String, backup As Boolean?)
        ' Logging starts once the settings are read, so that it does not read them first.
        If _Log Is Nothing Then
            _Log = New MemoryAppender
            log4net.Config.BasicConfigurator.Configure(_Log)
        End If
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not _Done.Add(form) Then Continue For
            If TypeOf form Is AutoUpdateUI Then
                Dim list As ListView = CType(form.Controls.Find("lstFilesneedsUpdate", True)(0), ListView)
                Dim box As CheckBox = CType(form.Controls.Find("autoBackup", True)(0), CheckBox)
                _Seen.Add("list: " & String.Join(",", list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(t) t)))
                _Seen.Add("backup: " & box.Checked)
                If backup.HasValue Then box.Checked = backup.Value
                ' Clicked from the message loop, as a user would, not from within this tick.
                If button.Length > 0 Then form.BeginInvoke(New Action(AddressOf CType(form.Controls.Find(button, True)(0), Button).PerformClick))
            Else
                ' A message box keeps its text in a field of its own under Mono.
                Dim text = form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                _Seen.Add(If(text Is Nothing, "window: " & form.Text, "message: " & CStr(text.GetValue(form))))
                form.Close()
            End If
        Next
    End Sub
End Class
