Imports System.Net
Imports System.Xml

Namespace SyreRa.EDGE.Application
''' <summary>
''' Checks a WebDAV folder for newer program files at startup, applies them to the application
''' folder, and then hands control to Start.Run in every case. Main reads the settings from the
''' executable's .config file and decides whether an update is due. It lists the remote tree with
''' PROPFIND and keeps each resource that is missing or older locally in the shared needsupdate
''' list, which the AutoUpdateUI dialog and UpdateNow both read. If the dialog raises updateNow, the
''' affected files can be backed up with a batch restore script, each file is downloaded through a
''' temp file, and the new lastUpdate date is written back. Files that cannot be replaced are saved
''' beside the original under a timestamped name and reported, and one assembly is unregistered and
''' re-registered for COM around its replacement.
''' </summary>
Public Class AutoUpdate
  ' Begin AutoUpdate change
  Private Shared _Log As log4net.ILog = SyreRa.Common.log4net.GetLogger(GetType(AutoUpdate))

  Private Shared localFolder As String
  Private Shared remoteFolder As String = String.Empty
  Private Shared userName As String = String.Empty
  Private Shared password As String = String.Empty
  ''' <summary>
  ''' -1 means updating is off: Main only attempts an update when this is zero or more.
  ''' </summary>
  Private Shared updateFrequency As Integer = -1
  ''' <summary>
  ''' With Date.MaxValue, Date.Now minus lastUpdate gives a negative day count. That count is below
  ''' any frequency of zero or more, so no update is due until a real date has been read.
  ''' </summary>
  Private Shared lastUpdate As Date = Date.MaxValue
  Private Shared forceUpdate As Boolean = False

  ' Begin AutoUpdate change
  Private Shared attemptUpdate As Boolean = False
  Private Shared baseDirectory As String = AppDomain.CurrentDomain.BaseDirectory
  ''' <summary>
  ''' Filled by UpdateFile when a file cannot be replaced. It maps the original local path to the
  ''' timestamped path where the new copy was saved instead.
  ''' </summary>
  Private Shared filesInUse As New SortedList
  ''' <summary>
  ''' Set by Main from CompareContents and read later by UpdateNow when the dialog raises its event,
  ''' so both need it as a shared field.
  ''' </summary>
  Private Shared needsupdate As SortedList
  ''' <summary>
  ''' A single dialog instance is shared by Main, the event handlers and UpdateFile. UpdateFile
  ''' advances its progress bar once for each downloaded file.
  ''' </summary>
  Private Shared _ProgressUI As New AutoUpdateUI

  <STAThread()> _
  Public Shared Sub Main()

    ' The ByRef arguments are the shared fields themselves, so any setting that fails to parse
    ' leaves its disabling default from the field declarations.
    GetConfigurationSettings(remoteFolder, userName, password, updateFrequency, lastUpdate, forceUpdate)

    attemptUpdate = (remoteFolder IsNot Nothing AndAlso remoteFolder.Length > 0)
    attemptUpdate = attemptUpdate AndAlso Not updateFrequency < 0
    ' Example: with updateFrequency 7 and a lastUpdate 3 days ago, 3 < 7 and the update is
    ' skipped. After 8 days the check passes. A frequency of 0 allows a check on every start once
    ' lastUpdate is in the past.
    attemptUpdate = attemptUpdate AndAlso Not Date.Now.Subtract(lastUpdate).Days < updateFrequency
    ' The network probe runs last because AndAlso short-circuits, so no request is sent when the
    ' settings already rule the update out.
    attemptUpdate = attemptUpdate AndAlso CanConnect(remoteFolder)
    If attemptUpdate Then
      Try
        needsupdate = CompareContents(remoteFolder, baseDirectory)
        If needsupdate.Count > 0 Then
          _ProgressUI.RemoteFolder = remoteFolder
          _ProgressUI.FilesNeedsUpdate = needsupdate
          _ProgressUI.ForceUpdate = forceUpdate
          ' UpdateNow or UpdateLater runs while ShowDialog below is blocking. Both handlers close
          ' and dispose the dialog, which ends ShowDialog.
          AddHandler _ProgressUI.updateNow, AddressOf UpdateNow
          AddHandler _ProgressUI.updateLater, AddressOf UpdateLater
          ' Loads the saved backup checkbox state before the dialog is shown, so the user sees the
          ' previous choice.
          loadRestoreMode()
          _ProgressUI.ShowDialog()
        End If
      Catch ex As Exception
        ' Do nothing.
      End Try
    End If

    ' Reached whether the update ran, was postponed, was not due or failed, because exceptions
    ' above are swallowed.
    Dim myAutoUpdate As New Start
    myAutoUpdate.Run()

  End Sub

  ''' <summary>
  ''' Handler for the dialog's updateNow event. The order matters: backups are taken before
  ''' UpdateFiles overwrites the originals, and lastUpdate is written only after the downloads. The
  ''' next run then waits updateFrequency days from now.
  ''' </summary>
  Private Shared Sub UpdateNow()

    Try

      ' Save the restore mode (back and restore locally stored files or not).
      saveRestoreMode()

      ' Back up changes files; assign back folder path to "localFolder"
      ' and assign bakFiles list.
      BackupFiles(needsupdate)

      ' Start actual update.
      UpdateFiles(needsupdate, remoteFolder, filesInUse)
      ' Only the lastUpdate value is actually rewritten by SetConfigurationSettings. The other two
      ' arguments are passed but not stored.
      SetConfigurationSettings(baseDirectory, remoteFolder, updateFrequency, Date.Now)

      If filesInUse.Count > 0 Then
        Dim msgs As New Text.StringBuilder
        msgs.AppendFormat( _
            My.Resources.AutoUpdate_Files_Could_Not_Update, _
            filesInUse.Count, _
            baseDirectory _
        )
        msgs.Append( _
            System.Environment.NewLine _
        )
        msgs.AppendFormat( _
            My.Resources.AutoUpdate_For_Each_File _
        )
        msgs.Append( _
            System.Environment.NewLine _
        )
        msgs.Append( _
            System.Environment.NewLine _
        )
        Dim ProgFile, prog_file, date_file As String
        For Each ProgFile In filesInUse.Keys
          ' Both the key and the stored value begin with baseDirectory, so stripping that prefix
          ' shows paths relative to the application folder. Example: a key of baseDirectory &
          ' "x.dll" is listed as "x.dll <-- x.dll.yyyyMMddHHmmss".
          prog_file = ProgFile.Remove(0, baseDirectory.Length)
          date_file = filesInUse.Item(ProgFile).ToString.Remove(0, baseDirectory.Length)
          msgs.AppendFormat("{0} <-- {1}{2}", prog_file, date_file, Environment.NewLine)
        Next
        msgs.Append( _
            System.Environment.NewLine _
        )
        msgs.Append( _
            My.Resources.AutoUpdate_After_Manual_Update _
        )

        SyreRa.Common.Message.Show(msgs.ToString, _
               SyreRa.Common.Message.Type.Blocking, _
               My.Resources.AutoUpdate_Files_In_Use_Caption, _
               MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        ' Opens the application folder in Explorer so the user can swap in the timestamped copies
        ' by hand.
        System.Diagnostics.Process.Start("explorer.exe", """" & baseDirectory & """")

      ElseIf forceUpdate Then
        ' Notify the user that the update was successful.
        SyreRa.Common.Message.Show("AutoUpdate of EDGE completed." _
               , SyreRa.Common.Message.Type.Blocking _
               , "Information" _
               , MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
      End If
    Catch ex As Exception
      ' Do nothing.
    Finally
      ' Runs even after an exception, so the modal dialog is always dismissed and Main can
      ' continue.
      _ProgressUI.Close()
      _ProgressUI.Dispose()
    End Try

  End Sub
  ''' <summary>
  ''' Handler for the dialog's updateLater event. lastUpdate is left unchanged, so the update is
  ''' offered again on the next start.
  ''' </summary>
  Private Shared Sub UpdateLater()

    saveRestoreMode()
    _ProgressUI.Close()
    _ProgressUI.Dispose()

  End Sub
  ' End AutoUpdate change

  ' Begin AutoUpdate change
  Private Shared Function GetExecutableName() As String

    ' CodeBase is a file URI, and GetFileName takes its last segment. This name only pre-fills the
    ' save dialog in BrowseLocalFolder.
    Return IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)

  End Function
  ' End AutoUpdate change

  ' Begin AutoUpdate change
  Private Shared Sub GetConfigurationSettings(ByRef remoteFolder As String, ByRef userName As String, ByRef password As String _
     , ByRef updateFrequency As Integer, ByRef lastUpdate As Date, ByRef force As Boolean)

    ' Guarantees that a non-empty .config file exists before AppSettings is read.
    VerifyConfigurationFile()
    Try
      With System.Configuration.ConfigurationManager.AppSettings
        remoteFolder = .Item("remoteFolder")
        userName = .Item("userName")
        password = .Item("password")
        Try
          ' A missing or non-numeric value throws and falls back to -1, which turns updating off.
          updateFrequency = Integer.Parse(.Item("updateFrequency"))
        Catch
          updateFrequency = -1
        End Try
        Try
          ' Must parse the "yyyy-MM-dd HH:mm:ss" form that SetConfigurationSettings writes.
          ' Otherwise the value becomes Date.MaxValue and no update is ever due.
          lastUpdate = Date.Parse(.Item("lastUpdate"))
        Catch
          lastUpdate = Date.MaxValue
        End Try
        Try
          Dim tmp As Object = .Item("force")
          ' A missing key gives Nothing, which Boolean.Parse rejects, so force defaults to False.
          force = Boolean.Parse(CStr(tmp))
        Catch ex As Exception
          force = False
        End Try
      End With
    Catch ex As System.Configuration.ConfigurationErrorsException
      Try
        ' Use an absolute path to the .config file.
        Dim configFile As String = _
            System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"
        ' A malformed .config file raises ConfigurationErrorsException. The file is moved to the
        ' Recycle Bin and a default one is written in the Finally block. Nothing is re-read in
        ' this call, so the settings keep their defaults.
        My.Computer.FileSystem.DeleteFile(configFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)

      Catch
      Finally
        VerifyConfigurationFile()
      End Try
    Catch ex As System.Exception
      ' Do nothing.
    End Try
  End Sub

  Private Shared Sub SetConfigurationSettings(ByVal localFolder As String, ByVal remoteFolder As String _
     , ByVal updateFrequency As Integer, ByVal lastUpdate As Date)

    ' Loads the file as raw XML rather than through ConfigurationManager, so the change is saved
    ' straight to disk.
    Dim configFile As String = VerifyConfigurationFile()

    Dim doc As New System.Configuration.ConfigXmlDocument
    doc.Load(configFile)
    ' Expects an appSettings element with add children, which the default file from
    ' VerifyConfigurationFile has. Keys are matched case-insensitively through ToLower.
    For Each node As System.Xml.XmlElement In _
          DirectCast(doc.DocumentElement.GetElementsByTagName("appSettings").Item(0), System.Xml.XmlElement).GetElementsByTagName("add")
      Select Case node.GetAttribute("key").ToLower
        Case "remotefolder"
        Case "updatefrequency"
        Case "lastupdate"
          ' Uses the same format as the default value written by VerifyConfigurationFile, which
          ' Date.Parse in GetConfigurationSettings can read back.
          node.SetAttribute("value", lastUpdate.ToString("yyyy-MM-dd HH:mm:ss"))
        Case Else
      End Select
    Next
    doc.Save(configFile)

  End Sub

  Private Shared Function VerifyConfigurationFile() As String

    ' First, determine the location of the configuration file.
    ' Use an absolute path to the .config file.
    Dim configFile As String = _
        System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"
    ' A zero-length file counts as missing, because ConfigurationManager cannot read it.
    If IO.File.Exists(configFile) AndAlso My.Computer.FileSystem.GetFileInfo(configFile).Length > 0 Then
      Return configFile
    End If

    ' The file doesn't exist or has length equal to zero. Create/recreate it.
    Dim doc As New System.Xml.XmlDocument
    ' Everything from here to Save writes a complete default configuration. It includes every key
    ' that GetConfigurationSettings reads, with values that keep auto-update off.
    doc.AppendChild(doc.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8"""))
    Dim configuration As System.Xml.XmlElement = doc.CreateElement("configuration")
    doc.AppendChild(configuration)
    Dim configSections As System.Xml.XmlElement = doc.CreateElement("configSections")
    configuration.AppendChild(configSections)
    Dim section As System.Xml.XmlElement = doc.CreateElement("section")
    section.SetAttribute("name", "licenses")
    section.SetAttribute("type", "SyreRa.Registration.Configuration.LicenseConfigurationSection, SyreRa.Registration")
    configSections.AppendChild(section)
    Dim startup As System.Xml.XmlElement = doc.CreateElement("startup")
    configuration.AppendChild(startup)
    Dim supportedRuntime As System.Xml.XmlElement = doc.CreateElement("supportedRuntime")
    supportedRuntime.SetAttribute("version", "v2.0.50727")
    startup.AppendChild(supportedRuntime)
    Dim licenses As System.Xml.XmlElement = doc.CreateElement("licenses")
    configuration.AppendChild(licenses)
    Dim appSettings As System.Xml.XmlElement = doc.CreateElement("appSettings")
    configuration.AppendChild(appSettings)
    Dim add As System.Xml.XmlElement = doc.CreateElement("add")
    add.SetAttribute("key", "DataDynamicsARLic")
    add.SetAttribute("value", "YOUR_ACTIVEREPORTS_LICENSE_KEY")
    appSettings.AppendChild(add)
    add = doc.CreateElement("add")
    add.SetAttribute("key", "remoteFolder")
    add.SetAttribute("value", String.Empty)
    appSettings.AppendChild(add)
    add = doc.CreateElement("add")
    add.SetAttribute("key", "userName")
    add.SetAttribute("value", String.Empty)
    appSettings.AppendChild(add)
    add = doc.CreateElement("add")
    add.SetAttribute("key", "password")
    add.SetAttribute("value", String.Empty)
    appSettings.AppendChild(add)
    add = doc.CreateElement("add")
    add.SetAttribute("key", "updateFrequency")
    ' -1 makes Main skip the update check until someone sets a real frequency.
    add.SetAttribute("value", "-1")
    appSettings.AppendChild(add)
    add = doc.CreateElement("add")
    add.SetAttribute("key", "lastUpdate")
    ' An early date, so as soon as a frequency is configured the next start counts as due.
    add.SetAttribute("value", "1900-01-01 00:00:00")
    appSettings.AppendChild(add)
    add = doc.CreateElement("add")
    add.SetAttribute("key", "force")
    add.SetAttribute("value", Boolean.FalseString)
    appSettings.AppendChild(add)
    doc.Save(configFile)

    ' Return the configuration file.
    Return configFile

  End Function
  ' End AutoUpdate change

  ' Begin AutoUpdate change
  Private Shared Function BrowseLocalFolder() As String

    ' A save dialog serves as a folder picker: the user chooses a file name, and only its
    ' directory is kept.
    Dim dialog As New SaveFileDialog
    dialog.Title = My.Resources.AutoUpdate_BrowseFolder_Title
    dialog.FileName = GetExecutableName()
    dialog.Filter = "Executable Files (*.exe)|*.exe"
    dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
    dialog.ShowDialog()

    ' If the dialog is cancelled, FileName keeps the bare executable name, whose directory is
    ' empty, so the result is just "\".
    Return IO.Path.GetDirectoryName(dialog.FileName) & "\"

  End Function

  Private Shared Function GetDirectoryContents(ByVal url As String, ByVal deep As Boolean) _
      As SortedList

    ' Begin -- Get directory information in XML format
    Dim Request As HttpWebRequest = HttpWebRequest.Create(url)

    Request.Headers.Add("Translate: f")
    Request.KeepAlive = False
    Request.ProtocolVersion = HttpVersion.Version10
    AuthenticateRequest(Request)

    Dim requestBody As String
    requestBody = "<?xml version='1.0' encoding='utf-8' ?>" & _
        "<a:propfind xmlns:a='DAV:'>" & _
        "  <a:prop>" & _
        "    <a:displayname/>" & _
        "    <a:iscollection/>" & _
        "    <a:getlastmodified/>" & _
        "  </a:prop>" & _
        "</a:propfind>"
    ' PROPFIND with the body above asks for the name, folder flag and modification time of each
    ' resource. With Depth infinity, the whole tree comes back in one response.
    Request.Method = "PROPFIND"
    If deep Then
      Request.Headers.Add("Depth: infinity")
    Else
      Request.Headers.Add("Depth: 1")
    End If
    ' The length is counted in characters, which equals the byte count only because the body is
    ' pure ASCII. It must be set before GetRequestStream.
    Request.ContentLength = requestBody.Length
    Request.ContentType = "text/xml"
    Dim reqStream As System.IO.Stream = Request.GetRequestStream()
    reqStream.Write(System.Text.Encoding.ASCII.GetBytes(requestBody), 0 _
        , System.Text.Encoding.ASCII.GetBytes(requestBody).Length)
    reqStream.Close()

    Dim Response As HttpWebResponse
    Dim sw As System.IO.StreamReader
    Try
      Response = Request.GetResponse()
      sw = New System.IO.StreamReader(Response.GetResponseStream())
    Catch ex As System.Net.WebException
      _Log.Debug("APPMANAGER:  Error accessing Url " & url)
      _Log.Debug(ex.Message, ex)
      ' Logged and rethrown. When called from Main, the exception ends up in Main's catch, and no
      ' update is offered.
      Throw ex
    End Try

    Dim ResponseXML As New Text.StringBuilder
    Dim CBuffer(1024) As [Char]
    Dim ret As Integer = 0
    ret = sw.Read(CBuffer, 0, 1024)
    ' Reads up to 1024 characters at a time until Read returns 0 at the end of the stream.
    While ret > 0
      ResponseXML.Append(CBuffer, 0, ret)
      ret = sw.Read(CBuffer, 0, 1024)
    End While

    sw.Close()
    ' End -- Get directory information in XML format.

    ' Begin -- Parse directory information XML data.
    Dim doc As New System.Xml.XmlDocument
    doc.LoadXml(ResponseXML.ToString)

    ' Create namespace manager and add "DAV:" namespace
    Dim nsmgr As New System.Xml.XmlNamespaceManager(doc.NameTable)
    nsmgr.AddNamespace("a", "DAV:")

    ' The four node lists are matched by position, so every response entry must carry all three
    ' properties and an href in the same order. Otherwise an index would pair values from
    ' different resources.
    Dim names As XmlNodeList = doc.SelectNodes("//a:prop/a:displayname", nsmgr)
    Dim isfold As XmlNodeList = doc.SelectNodes("//a:prop/a:iscollection", nsmgr)
    Dim mdate As XmlNodeList = doc.SelectNodes("//a:prop/a:getlastmodified", nsmgr)
    Dim hrefs As XmlNodeList = doc.SelectNodes("//a:href", nsmgr)

    Dim list As New SortedList
    Dim res As Resource

    ' Removes trailing slashes from url.
    Dim trimChars() As Char = {"/"c}
    ' Normalised the same way as each href below, so the entry describing the requested folder
    ' itself can be recognised and skipped.
    url = url.ToLower.TrimEnd(trimChars)

    ' Compare the resource name to exclusions.
    Dim resourceName As String
    For index As Integer = 0 To names.Count - 1

      resourceName = names.Item(index).InnerText.ToLower()

      ' Verify that the resource isn't the documentation file that comes with the Release Build.
      If resourceName.Equals("index.htm") _
          OrElse resourceName.Equals("index.html") _
          OrElse resourceName.Equals("web.config") _
          OrElse resourceName.EndsWith(".pdb") _
          OrElse hrefs.Item(index).InnerText.ToLower.TrimEnd(trimChars).Equals(url) Then Continue For

      res = New Resource
      res.Name = names(index).InnerText
      ' iscollection arrives as "1" or "0", so it is converted to an integer first and then to a
      ' Boolean.
      res.IsFolder = Convert.ToBoolean(Convert.ToInt32(isfold(index).InnerText))
      res.Url = hrefs(index).InnerText
      ' Stored in UTC so CompareContents can compare it directly with GetLastWriteTimeUtc.
      res.LastModified = Convert.ToDateTime(mdate(index).InnerText).ToUniversalTime
      ' Keyed by href, so the sorted keys put a folder's URL before the URLs inside it. A repeated
      ' href would make Add throw.
      list.Add(res.Url, res)

    Next

    Return list

    ' End -- Parse directory information XML data.

  End Function

  ''' <summary>
  ''' Returns the subset of the remote listing that needs downloading or creating, keyed by URL,
  ''' with LocalPath filled in for later use by BackupFiles and UpdateFiles.
  ''' </summary>
  Private Shared Function CompareContents(ByVal remoteFolder As String, ByVal localFolder As String) As SortedList

    Dim compare As Resource
    ' Any failure here, such as a network error, propagates to the caller. Failures inside the
    ' loop below are swallowed, and the entries collected so far are returned.
    Dim comparelist As SortedList = GetDirectoryContents(remoteFolder, True)
    Dim uri, localpath As String
    Dim updatelist As New SortedList
    Try
      For Each uri In comparelist.Keys
        compare = DirectCast(comparelist(uri), Resource)
        ' Determins the local system path with the remote directory path.
        localpath = uri.Replace(remoteFolder, localFolder)
        ' Only resources that map into the local folder are considered.
        If Not IsInsideFolder(localpath, localFolder) Then Continue For
        ' Records the localpath to the Resource item for future use.
        compare.LocalPath = localpath
        ' A folder is listed only when it is missing locally. A file is listed when it is missing
        ' or its local UTC write time is earlier than the remote modification time.
        If compare.IsFolder Then
          ' Look to see if the directory folder exists on the local system.
          ' If not, then add it to the update list.
          If Not IO.Directory.Exists(localpath) Then
            updatelist.Add(uri, compare)
          End If
        Else
          ' Look to see if the file exists on the local system.
          ' If not, then add it to the update list.
          If Not IO.File.Exists(localpath) _
          OrElse Date.Compare(IO.File.GetLastWriteTimeUtc(localpath), compare.LastModified) < 0 Then
            ' After a download, UpdateFile sets the local write time to the remote LastModified.
            ' Date.Compare then returns 0 on the next run, and the file is not listed again.
            updatelist.Add(uri, compare)
          End If

        End If
      Next
    Catch ex As Exception
    End Try

    Return updatelist

  End Function

  ''' <summary>
  ''' Both paths are resolved with GetFullPath and stripped of trailing separators before comparing,
  ''' so "..", mixed slashes and case differences do not matter.
  ''' </summary>
  Private Shared Function IsInsideFolder(ByVal path As String, ByVal folder As String) As Boolean

    Try
      Dim root As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
      Dim full As String = IO.Path.GetFullPath(path).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
      Return full.Equals(root, StringComparison.OrdinalIgnoreCase) _
          OrElse full.StartsWith(root & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    Catch
      ' Paths that GetFullPath cannot resolve, such as an href left unmapped by Replace, count as
      ' outside.
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Copies the stream into a new temp file in blocks of up to 4096 bytes and returns its path. The
  ''' caller owns the file and must move or delete it.
  ''' </summary>
  Private Shared Function CopyStreamToDisk(ByVal responseStream As IO.Stream) As String

    Dim read_buffer(4096) As [Byte]
    Dim filePath As String = IO.Path.GetTempFileName

    Dim fStream As IO.FileStream = IO.File.Open(filePath, IO.FileMode.Create, IO.FileAccess.ReadWrite)

    Try
      Dim len As Integer = responseStream.Read(read_buffer, 0, 4096)

      While len > 0
        fStream.Write(read_buffer, 0, len)
        len = responseStream.Read(read_buffer, 0, 4096)
      End While
    Catch
      ' On a read or write failure, the partial temp file is closed and deleted before the
      ' exception is rethrown.
      fStream.Close()
      IO.File.Delete(filePath)
      Throw
    End Try

    fStream.Close()

    Return filePath

  End Function

  ''' <summary>
  ''' Downloads one file to resource.LocalPath. If the existing file cannot be deleted, the new copy
  ''' goes to a timestamped sibling path, and that path is recorded in filesInUse.
  ''' </summary>
  Private Shared Sub UpdateFile(ByVal url As String, ByVal resource As Resource, ByVal filesInUse As SortedList)

    Dim wReq As HttpWebRequest = HttpWebRequest.Create(url)
    Dim wResp As HttpWebResponse

    AuthenticateRequest(wReq)

    If IO.File.Exists(resource.LocalPath) Then
      ' Lets the server answer 304 Not Modified for an unchanged file, which shows up below as a
      ' WebException carrying a response.
      wReq.IfModifiedSince = IO.File.GetLastWriteTime(resource.LocalPath)
    End If

    Try
      wResp = wReq.GetResponse()
    Catch ex As System.Net.WebException
      If ex.Response Is Nothing Then
        SyreRa.Common.Message.Show(String.Format(My.Resources.Error_Access, url, Environment.NewLine, ex.Message), _
               SyreRa.Common.Message.Type.ErrorFatal, _
               My.Resources.Download_Error, _
               MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        ' Each early Exit Sub in this block returns before the second Try, so the progress bar is
        ' not advanced for these files.
        Exit Sub
      Else
        If DirectCast(ex.Response, HttpWebResponse).StatusCode = System.Net.HttpStatusCode.NotModified Then
          ' Do nothing. It's a folder or the file already exists and it's the same.
          ex.Response.Close()
          Exit Sub
        End If
      End If
      ex.Response.Close()
      SyreRa.Common.Message.Show(String.Format(My.Resources.Error_Access, url, Environment.NewLine, ex.Message), _
             SyreRa.Common.Message.Type.ErrorFatal, _
             My.Resources.Download_Error, _
             MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
      Exit Sub
    End Try
    Dim responseStream As System.IO.Stream = Nothing
    Dim tmpPath As String
    Dim dstPath As String = resource.LocalPath
    Try
      responseStream = wResp.GetResponseStream
      tmpPath = CopyStreamToDisk(responseStream)

      If IO.File.Exists(dstPath) Then
        Try
          ' Unregisters the special-cased assembly before its file is removed. If Delete then
          ' throws, the file is in use and the copy is saved under a new name instead.
          SpecialFileHandling(dstPath, True)
          IO.File.Delete(dstPath)
        Catch ex As Exception
          ' The suffix comes from the temp file's write time. It also changes the file name
          ' without extension, so the SpecialFileHandling call after the move does not match the
          ' special case, and nothing is re-registered for a staged copy.
          dstPath = dstPath & "." & IO.File.GetLastWriteTime(tmpPath).ToString("yyyyMMddHHmmss")
          filesInUse.Add(resource.LocalPath, dstPath)
        End Try
      End If
      IO.File.Move(tmpPath, dstPath)
      ' Copies the remote modification time onto the local file so the next CompareContents sees
      ' it as current.
      IO.File.SetLastWriteTimeUtc(dstPath, resource.LastModified)
      SpecialFileHandling(dstPath, False)

    Catch ex As Exception
      Throw ex
    Finally
      If responseStream IsNot Nothing Then responseStream.Close()
      If wResp IsNot Nothing Then wResp.Close()
      ' In Finally so the progress bar advances for each file that reached this point, whether the
      ' copy succeeded or not.
      _ProgressUI.IncrementPogressbar(dstPath)
    End Try

  End Sub

  ''' <summary>
  ''' Works through the sorted keys in order, so each folder is created before the files under it
  ''' are downloaded. The first exception stops the remaining items and is shown to the user.
  ''' </summary>
  Private Shared Sub UpdateFiles(ByVal resourceList As SortedList, ByVal remoteFolder As String, ByVal filesInUse As SortedList)

    Try
      Cursor.Current = Cursors.WaitCursor
      Dim uri As String
      Dim res As Resource
      ' enumerate through the resources and copy the files over.
      For Each uri In resourceList.Keys
        res = DirectCast(resourceList(uri), Resource)
        If res.IsFolder Then
          IO.Directory.CreateDirectory(res.LocalPath)
        Else
          UpdateFile(uri, res, filesInUse)
        End If
      Next
    Catch ex As Exception
      SyreRa.Common.Message.Show(ex, My.Resources.AutoUpdate_Error)
    Finally
      Cursor.Current = Cursors.Default
    End Try

  End Sub


  ''' <summary>
  ''' Copies each existing source file to its backup path. File.Copy does not overwrite, so an
  ''' existing backup file makes it throw, and BackupFiles logs that and skips the restore script.
  ''' </summary>
  Private Shared Sub SaveRestoreFiles(ByRef dstFolder As String _
          , ByRef bakFiles As Dictionary(Of String, String))

    Dim filePath As IEnumerator(Of KeyValuePair(Of String, String)) = _
        CType(bakFiles.GetEnumerator(), IEnumerator(Of KeyValuePair(Of String, String)))
    While filePath.MoveNext()
      Dim srcFile As String = filePath.Current.Key
      Dim dstFile As String = filePath.Current.Value
      ' Check if file exists with its full path    
      If System.IO.File.Exists(srcFile) Then
        ' Copy the file to the backup folder
        System.IO.File.Copy(srcFile, dstFile)
      End If
    End While

  End Sub

  ''' <summary>
  ''' Writes restore.bat into the backup folder. The script puts the backed-up copies back and rolls
  ''' back through temp copies if any step fails.
  ''' </summary>
  Private Shared Sub BuildRestoreScript(ByRef dstFolder As String _
          , ByRef bakFiles As Dictionary(Of String, String))


    ' Create a batch file in the backup folder for restoring.
    Dim filePath As String = dstFolder + "restore.bat"
    ' Check if file already exists. If yes, delete it.      
    If System.IO.File.Exists(filePath) Then
      System.IO.File.Delete(filePath)
    End If
    ' Create a new restore.bat
    Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(filePath)
    ' Overwrite the file if it exists
    sw.WriteLine("@ECHO OFF")
    sw.WriteLine("")
    sw.WriteLine(":begin_script")
    sw.WriteLine("ECHO *** Please save your work and close all other programs before continuing. ***")
    sw.WriteLine("PAUSE")
    sw.WriteLine("")
    sw.WriteLine("ECHO *** Begin Restore script. ***")
    sw.WriteLine("")
    sw.WriteLine(":begin_clean")
    ' All temp copies get a ".0" extension in the temp folder. begin_clean deletes any left from
    ' an earlier run, so the rollback below only sees copies made by this run.
    Dim AllFiles As String = """" & IO.Path.Combine(IO.Path.GetTempPath(), "*.0") & """"
    sw.WriteLine(String.Format("IF EXIST {0} DEL /Q {0}", AllFiles))
    sw.WriteLine("")
    sw.WriteLine(":restore0")
    Dim count As Integer = 0
    Dim currentUndo As String = "undo0"
    Dim filePaths As IEnumerator(Of KeyValuePair(Of String, String)) = _
        CType(bakFiles.GetEnumerator(), IEnumerator(Of KeyValuePair(Of String, String)))
    ' Each file adds a restore step and an undo step. With two files the restore chain runs
    ' restore0, then restore1, then restore2, which jumps to end_script. The undo chain runs undo0
    ' for file 1, undo1 for file 2, and undo2, which deletes the temp copies.
    While filePaths.MoveNext()
      Dim srcFile As String = filePaths.Current.Key
      Dim fileName As String = IO.Path.GetFileName(srcFile)
      Dim dstFile As String = filePaths.Current.Value
      srcFile = """" & srcFile & """"
      Dim tmpFile As String = """" & IO.Path.Combine(IO.Path.GetTempPath(), fileName & ".0") & """"
      Dim dstFile2 As String = """" & dstFile & """"
      Dim nextUndo As String = currentUndo
      count += 1
      currentUndo = "undo" & count.ToString
      Dim nextRestore As String = "restore" & count.ToString
      Dim nonExist As String = "error_nonExist" & count.ToString
      Dim nonReplace As String = "error_nonReplace" & count.ToString
      ' Check if file exists with its full path    
      sw.WriteLine(String.Format("IF NOT EXIST {0} GOTO {1}", dstFile2, nonExist))
      sw.WriteLine(String.Format("ECHO *** Restoring file '{0}' ...", fileName))
      ' Saves the current file to the temp folder before deleting it, so a later failure can put
      ' it back.
      sw.WriteLine(String.Format("IF EXIST {0} COPY /Y {0} {1}", srcFile, tmpFile))
      sw.WriteLine(String.Format("IF EXIST {0} DEL /Q {0}", srcFile))
      ' If the file still exists after DEL, it is locked. The script jumps to undo0, which rolls
      ' back the files already replaced.
      sw.WriteLine(String.Format("IF EXIST {0} GOTO {1}", srcFile, nonReplace))
      sw.WriteLine(String.Format("COPY /Y {0} {1}", dstFile2, srcFile))
      sw.WriteLine(String.Format("GOTO {0}", nextRestore))
      sw.WriteLine("")
      sw.WriteLine(":" & nextUndo)
      ' Rollback walks the files in the same order. It stops at the first file without a temp
      ' copy, which is the first file the restore never touched.
      sw.WriteLine(String.Format("IF NOT EXIST {0} GOTO end_script", tmpFile))
      sw.WriteLine(String.Format("ECHO *** Rolling back file '{0}' ...", fileName))
      sw.WriteLine(String.Format("IF EXIST {0} DEL /Q {0}", srcFile))
      sw.WriteLine(String.Format("IF EXIST {0} GOTO end_script", srcFile))
      sw.WriteLine(String.Format("COPY /Y {0} {1}", tmpFile, srcFile))
      sw.WriteLine(String.Format("GOTO {0}", currentUndo))
      sw.WriteLine("")
      sw.WriteLine(":" & nonExist)
      sw.WriteLine(String.Format("ECHO *** Backup file '{0}' not found.  Aborting...", fileName))
      sw.WriteLine("GOTO undo0")
      sw.WriteLine("")
      sw.WriteLine(":" & nonReplace)
      sw.WriteLine(String.Format("ECHO *** Existing file '{0}' update failed.  Aborting...", fileName))
      sw.WriteLine("GOTO undo0")
      sw.WriteLine("")
      sw.WriteLine(":" & nextRestore)
    End While
    sw.WriteLine("GOTO end_script")
    sw.WriteLine("")
    sw.WriteLine(":" & currentUndo)
    sw.WriteLine(String.Format("IF EXIST {0} DEL /Q {0}", AllFiles))
    sw.WriteLine("GOTO end_script")
    sw.WriteLine("")
    sw.WriteLine(":end_script")
    sw.WriteLine("ECHO *** End Restore script. ***")
    sw.WriteLine("PAUSE")
    sw.WriteLine("")
    sw.Flush()
    sw.Close()

  End Sub

  ''' <summary>
  ''' Stores the backup checkbox state in the current user's registry key. Any failure is ignored,
  ''' and the setting is simply not saved.
  ''' </summary>
  Private Shared Sub saveRestoreMode()

    Try
      Dim mode As Boolean = _ProgressUI.autoBackup.Checked
      SyreRa.Common.Settings.GetRegistryKey _
          (Microsoft.Win32.RegistryHive.CurrentUser, _
           SyreRa.Common.Settings.Level.User _
          ).SetValue("SyreRa.EQuIS.Forms.AutoUpdateUI.autoBackup", mode)
    Catch
    End Try

  End Sub

  Private Shared Sub loadRestoreMode()

    Try
      Dim mode As Boolean = Convert.ToBoolean _
          (SyreRa.Common.Settings.GetRegistryKey _
              (Microsoft.Win32.RegistryHive.CurrentUser, _
               SyreRa.Common.Settings.Level.User _
              ).GetValue("SyreRa.EQuIS.Forms.AutoUpdateUI.autoBackup", False))
      ' If the value is missing, GetValue returns the False default. If reading fails, the
      ' checkbox keeps its designer state.
      _ProgressUI.autoBackup.Checked = mode
    Catch
    End Try

  End Sub

  ''' <summary>
  ''' Only runs when the backup checkbox is ticked. Files go into AutoBackup\yyyy-MM-dd-HHmm beside
  ''' the executable, and only files that exist locally and are about to be replaced are copied.
  ''' </summary>
  Private Shared Sub BackupFiles(ByRef resourceList As SortedList)

    If _ProgressUI.autoBackup.Checked Then
      ' Setup folder to store updated files.
      ' Use an absolute path to the executable.
      Dim localFolder As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\AutoBackup\"
      Dim dstFolder As String = IO.Path.Combine(localFolder, Date.Now.ToString("yyyy-MM-dd-HHmm")) & "\"

      ' Gather a list of files and their backup files.
      Dim filesBackup As New Dictionary(Of String, String)
      Dim uri As String
      Dim res As Resource
      Dim srcPath, dstPath As String
      For Each uri In resourceList.Keys
        res = DirectCast(resourceList(uri), Resource)
        If Not res.IsFolder Then
          srcPath = res.LocalPath
          If IO.File.Exists(srcPath) Then
            ' Backup names use only the file name, so the subfolder structure is flattened into
            ' one folder.
            dstPath = dstFolder & IO.Path.GetFileName(srcPath)
            filesBackup.Add(srcPath, dstPath)
          End If
        End If
      Next

      ' Preform file backup if there are files to backup.
      If filesBackup.Count > 0 Then
        ' Backup tasks.
        ' - Setup target folder.
        ' - Save backup files.
        ' - Script for restore.
        Try
          ' Create directories if they don't exist.
          If Not IO.Directory.Exists(localFolder) Then
            My.Computer.FileSystem.CreateDirectory(localFolder)
          End If
          If IO.Directory.Exists(dstFolder) = False Then
            My.Computer.FileSystem.CreateDirectory(dstFolder)
          End If
          ' Save backup files.
          SaveRestoreFiles(dstFolder, filesBackup)
          ' Prepare AutoRestore script.
          BuildRestoreScript(dstFolder, filesBackup)
        Catch ex As Exception
          ' Backup failures are logged but not rethrown, so UpdateNow goes on to update the files
          ' anyway.
          _Log.[Error](ex.Message, ex)
        End Try
      End If
    End If

  End Sub

  ' End AutoUpdate change

  Private Shared Sub AuthenticateRequest(ByVal Request As HttpWebRequest)

    ' With no user name configured, the request carries no credentials.
    If userName IsNot Nothing AndAlso userName.Length > 0 Then
      ' Force Basic authentication (to enable 1+ port/domain) while preventing cached credential spoofing
      'Create Credential Cache  and Network Credential for Request Credentials.  

      ' Cache the configured credentials for the request URI with basic auth
      Dim MyCredentialCache As New System.Net.CredentialCache
      Dim Credential As New System.Net.NetworkCredential(userName, password)
      ' The credential cache is tied to this request's URI and the Basic scheme only, so each
      ' request builds its own cache.
      MyCredentialCache.Add(Request.RequestUri, "Basic", Credential)

      ' Pass Credential Cache to Request
      Request.Credentials = MyCredentialCache
    End If

  End Sub


  ''' <summary>
  ''' Called with beforeDeletion True just before a file is deleted and with False after the new
  ''' file is moved into place. Only the one assembly named in the Case needs COM unregistration and
  ''' re-registration.
  ''' </summary>
  Private Shared Sub SpecialFileHandling(ByVal path As String, ByVal beforeDeletion As Boolean)

    Dim file As String = IO.Path.GetFileNameWithoutExtension(path).ToLower
    Select Case file
      Case "syrera.interfaces.arcgis.desktop"
        ' An update to the SyreRa.Interfaces.ArcGIS.Desktop.dll file requires un-registering
        ' the current file, letting the update proceed, and then re-registering the file.
        Try
          If beforeDeletion Then
            UnRegisterAssembly()
          Else
            RegisterAssembly()
          End If
        Catch ex As Exception
          _Log.[Error](ex.Message, ex)
        End Try
      Case Else
    End Select

  End Sub


  ''' <summary>
  ''' Sends a plain request to the folder URL. Only a 200 OK response returns True. Any other status
  ''' falls through and returns the default False.
  ''' </summary>
  Private Shared Function CanConnect(ByVal ulr As String) As Boolean

    Try
      Dim request As HttpWebRequest = System.Net.HttpWebRequest.Create(ulr)
      AuthenticateRequest(request)
      Dim response As HttpWebResponse = request.GetResponse
      request.Abort()
      If response.StatusCode = HttpStatusCode.OK Then Return True
    Catch ex As System.Net.WebException
      ' Expected behavior. Internet connection required online.
      Return False
    Catch ex As Exception
      ' Solicitously indicate that we cannot connect when something else goes wrong.
      Return False
    End Try

  End Function


  ''' <summary>
  ''' Caches the result of the version check after the first call.
  ''' </summary>
  Private Shared _IsRunningArcGIS10 As Boolean?
  Private Shared Function RegisterAssembly() As Boolean

    Try
      If IsRunningArcGIS10() Then
        ' Success is judged only by a zero exit code from ExecuteESRIRegAsm.
        If ExecuteESRIRegAsm(String.Format("{0}{1}{0} /v {2} /p Desktop /s", Convert.ToChar(&H22), IO.Path.Combine(My.Application.Info.DirectoryPath, "SyreRa.Interfaces.ArcGIS.Desktop.dll"), GetArcGISRealVersion)) = 0 Then Return True
      Else
        ' Otherwise the framework regasm tool is used with a file name relative to the application
        ' folder.
        Return RunRegasm("SyreRa.Interfaces.ArcGIS.Desktop.dll")
      End If
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try
    Return False

  End Function


  Private Shared Function UnRegisterAssembly() As Boolean

    Try
      If IsRunningArcGIS10() Then
        If ExecuteESRIRegAsm(String.Format("{0}{1}{0} /v {2} /p Desktop /u /s", Convert.ToChar(&H22), IO.Path.Combine(My.Application.Info.DirectoryPath, "SyreRa.Interfaces.ArcGIS.Desktop.dll"), GetArcGISRealVersion)) = 0 Then Return True
      Else
        Return UnRegAsm()
      End If
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try
    Return False

  End Function


  ''' <summary>
  ''' Starts the tool with no window and waits up to 30 seconds. Any exception is logged, and the
  ''' Integer default is returned.
  ''' </summary>
  Private Shared Function ExecuteESRIRegAsm(ByVal args As String) As Integer

    Try
      Dim Proc As Process = Process.Start(New ProcessStartInfo(GetESRIRegAsmPath(), args) With {.CreateNoWindow = True, .UseShellExecute = False})
      Proc.WaitForExit(30000)
      ExecuteESRIRegAsm = Proc.ExitCode
      Proc.Close()
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try

  End Function

  Private Shared Function GetESRIRegAsmPath() As String

    GetESRIRegAsmPath = String.Empty
    Try
      Dim ComProgramFiles As String
      ' Chooses the common program files folder from the architecture the process reports.
      ' Otherwise it reads the COMMONPROGRAMFILES(x86) variable.
      If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "x86" Then
        ComProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
      Else
        ComProgramFiles = Environment.GetEnvironmentVariable("COMMONPROGRAMFILES(x86)")
      End If
      GetESRIRegAsmPath = Chr(34) & System.IO.Path.Combine(ComProgramFiles, "ArcGIS\bin\ESRIRegAsm.exe") & Chr(34)
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try

  End Function

  ''' <summary>
  ''' Registers the assembly with regasm, exporting a .tlb with the same base name and storing the
  ''' codebase. Only a failure to start the process returns False, because regasm's exit code is not
  ''' read.
  ''' </summary>
  Private Shared Function RunRegasm(ByVal assemblyFilename As String) As Boolean

    Dim regAsmPath As String = String.Empty

    Try
      regAsmPath = GetRegAsmPath()

      Dim regasmStartInfo As New System.Diagnostics.ProcessStartInfo(regAsmPath)
      regasmStartInfo.WindowStyle = ProcessWindowStyle.Hidden
      regasmStartInfo.UseShellExecute = True

      ' Specifies the assembly file to register and the name of the exported type library.
      ' /codebase indicates that the path to the assembly should be stored in the registry.
      ' /nologo prevents the display of the Microsoft startup banner.
      ' /silent prevents the display of success messages.
      regasmStartInfo.Arguments = String.Format("{0} /tlb:{1} /codebase /nologo /silent" _
             , assemblyFilename _
             , System.IO.Path.ChangeExtension(assemblyFilename, ".tlb"))

      ' Specifies the working directory of this assembly when registered in the Windows Registry.
      regasmStartInfo.WorkingDirectory = My.Application.Info.DirectoryPath

      Dim proc As System.Diagnostics.Process = _
        System.Diagnostics.Process.Start(regasmStartInfo)

      proc.WaitForExit(10000)
    Catch ex As Exception
      SyreRa.Common.Message.Show(New Exception(String.Format("There was an error registering {0} for COM Interop with {1}:{2}{2}{3}", assemblyFilename, regAsmPath, Environment.NewLine, ex.Message)))
      Return False
    End Try
    Return True

  End Function


  ''' <summary>
  ''' Returns the WaitForExit result, which is True only when regasm exits within 10 seconds.
  ''' </summary>
  Private Shared Function UnRegAsm() As Boolean

    Try
      Dim codebase As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "SyreRa.Interfaces.ArcGIS.Desktop.dll")
      If codebase.StartsWith("file:///") Then
        codebase = codebase.Substring(8)
      End If

      Return System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(GetRegAsmPath()) With _
        {.WindowStyle = ProcessWindowStyle.Hidden, _
          .UseShellExecute = True, _
          .Arguments = " /unregister " & System.IO.Path.GetFileName(codebase), _
          .WorkingDirectory = System.IO.Path.GetDirectoryName(codebase)}).WaitForExit(10000)
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try
    Return False

  End Function

  ''' <summary>
  ''' Looks for regasm under the framework InstallRoot from the registry, or under SystemRoot if
  ''' that folder is missing, trying the v4.0 folder before v2.0.
  ''' </summary>
  Private Shared Function GetRegAsmPath() As String

    Dim result As String = String.Empty

    Try
      Dim dotnetFolder As String = System.Convert.ToString(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\.NETFramework", "InstallRoot", String.Empty))
      If Not IO.Directory.Exists(dotnetFolder) Then
        dotnetFolder = IO.Path.Combine(System.Environment.GetEnvironmentVariable("SystemRoot"), "Microsoft.NET\Framework")
      End If

      result = IO.Path.Combine(dotnetFolder, "v4.0.30319\regasm.exe")
      If Not IO.File.Exists(result) Then
        result = IO.Path.Combine(dotnetFolder, "v2.0.50727\regasm.exe")
      End If
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    Finally
      Try
        If Not IO.File.Exists(result) Then
          ' If neither candidate exists or the lookup threw, the bare name is returned, leaving it
          ' to the system search path.
          result = "regasm.exe"
        End If
      Catch
      End Try
    End Try

    Return result

  End Function

  Private Shared Function IsRunningArcGIS10() As Boolean

    Try
      If _IsRunningArcGIS10 Is Nothing Then
        ' Val reads the leading number. Example: a RealVersion of 9.3.1 is trimmed to 9.3, which
        ' is below 9.4, so the result is False. An empty version gives 0, so the result is also
        ' False.
        If Val(GetArcGISRealVersion()) >= 9.4 Then
          _IsRunningArcGIS10 = True
        Else
          _IsRunningArcGIS10 = False
        End If
      End If
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try
    Return _IsRunningArcGIS10.Value

  End Function

  Private Shared Function GetArcGISRealVersion() As String

    Dim version As String = String.Empty

    Try
      version = Convert.ToString(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ESRI\ArcGIS", "RealVersion", String.Empty))
      If Not String.IsNullOrEmpty(version) Then
        ' Keeps everything before the last dot, so a three-part version becomes two parts before
        ' IsRunningArcGIS10 compares it.
        version = version.Substring(0, version.LastIndexOf("."))
      End If
    Catch ex As Exception
      _Log.[Error](ex.Message, ex)
    End Try

    Return version

  End Function

  <Serializable()> _
  Private Class Resource

    Public Name As String
    Public Url As String
    ''' <summary>
    ''' Set by CompareContents after mapping the URL into the application folder, and read by
    ''' BackupFiles, UpdateFiles and UpdateFile.
    ''' </summary>
    Public LocalPath As String
    Public IsFolder As Boolean
    ''' <summary>
    ''' In UTC, as converted in GetDirectoryContents.
    ''' </summary>
    Public LastModified As Date
    Public AddedAtRuntime As Boolean

    Public Sub New()

    End Sub

  End Class

End Class

End Namespace
