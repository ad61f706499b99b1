' Stand-in for the maker's common library SyreRa.Common: only the members the launcher calls.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace SyreRa.Common

    Public Class log4net
        Public Shared Function GetLogger(type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    Public Class Message
        Public Enum Type
            Blocking
            ErrorFatal
        End Enum

        Public Shared Sub Show(ex As Exception)
            Show(ex, Windows.Forms.Application.ProductName)
        End Sub

        Public Shared Sub Show(ex As Exception, caption As String)
            Show(ex.Message, Type.ErrorFatal, caption, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        End Sub

        Public Shared Function Show(text As String, kind As Type, caption As String, buttons As MessageBoxButtons, defaultButton As MessageBoxDefaultButton) As DialogResult
            Dim icon As MessageBoxIcon = If(kind = Type.ErrorFatal, MessageBoxIcon.Error, MessageBoxIcon.Information)
            Return MessageBox.Show(text, caption, buttons, icon, defaultButton)
        End Function
    End Class

    Public Class Settings
        Public Enum Level
            User
        End Enum

        Public Shared Function GetRegistryKey(hive As RegistryHive, level As Level) As RegistryKey
            Return RegistryKey.OpenBaseKey(hive, RegistryView.Default).CreateSubKey("Software\SyreRa\" & level.ToString())
        End Function
    End Class

End Namespace

Namespace SyreRa.Common.Utilities

    Public Class Checksum
        Private ReadOnly _Hash As String

        Public Sub New(file As FileInfo)
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create(), stream As FileStream = file.OpenRead()
                _Hash = BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "")
            End Using
        End Sub

        Public Overrides Function ToString() As String
            Return _Hash
        End Function
    End Class

    Public Class File
        Public Shared Function IsInUse(path As String) As Boolean
            If Not IO.File.Exists(path) Then Return False
            Try
                Using stream As New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Return False
            Catch ex As IOException
                Return True
            End Try
        End Function
    End Class

End Namespace

Namespace SyreRa.Common.Resources

    Public Module Culture
        Public Sub ImpersonateCulture()
            Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture
        End Sub
    End Module

End Namespace
