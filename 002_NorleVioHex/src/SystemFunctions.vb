' Runs maintenance jobs over the shared database Connection and the servers it lists. The jobs
' apply SQL script files batch by batch, gather disk-use logs from each server's share, rebuild
' newsletter subscriptions and keep a limit property row in place. Each public job catches its own
' errors and passes them to WriteError instead of throwing, except that CreateDatabaseStructure
' lets file-opening errors escape. DiskSpaceTask feeds every log file it finds into one DiskSpace
' instance. It then finishes that instance with the last file seen, so the object lives for the
' whole server loop.
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

<ComClass("F1EEF13E-0970-42c0-9EA6-F510293FF543")> _
Public Class SystemFunctions
    Inherits HexObj

    Sub New()
        MyBase.New(True)
        Go(True)
    End Sub

    ''' <summary>
    ''' Reads hex.sql from Cfg.HexDir and runs it as separate commands, one per batch, splitting on
    ''' a line break followed by uppercase GO. A failing batch is logged and the remaining batches
    ''' still run. Opening and reading the file happen outside any Try, so a missing script reaches
    ''' the caller.
    ''' </summary>
    Public Sub CreateDatabaseStructure()
        Dim File As New FileInfo(Cfg.HexDir & "hex.sql")
        Dim Reader As New StreamReader(File.OpenRead)
        Dim Contents As String = Reader.ReadToEnd
        Reader.Close()
        Dim Com As SqlCommand = Connection.CreateCommand
        Dim Commands() As String = Split(Contents, vbCrLf & "GO")
        For Each Item As String In Commands
            ' Line breaks inside a batch are removed, e.g. "A\r\nGO\r\nB" splits into "A" and
            ' "\r\nB", and the second becomes "B". Batches left blank are skipped by the Trim
            ' check below.
            Item = Replace(Item, vbCrLf, "")
            If Item.Trim.Length > 0 Then
                Try
                    Com.CommandText = Item
                    Com.ExecuteNonQuery()
                Catch Ex As Exception
                    WriteError(Ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the same batch loop as CreateDatabaseStructure, but on Filename plus ".sql" in
    ''' Cfg.HexDir, and file errors are caught and logged as well.
    ''' </summary>
    Public Sub UpdateDatabaseStructure(ByVal Filename As String)
        Try
            Dim File As New FileInfo(Cfg.HexDir & Filename & ".sql")
            Dim Reader As New StreamReader(File.OpenRead)
            Dim Contents As String = Reader.ReadToEnd
            Reader.Close()
            Dim Com As SqlCommand = Connection.CreateCommand
            Dim Commands() As String = Split(Contents, vbCrLf & "GO")
            For Each Item As String In Commands
                If Not Item Is Nothing Then
                    Item = Replace(Item, vbCrLf, "")
                    If Item.Trim.Length > 0 Then
                        Try
                            Com.CommandText = Item
                            Com.ExecuteNonQuery()
                        Catch Ex As Exception
                            WriteError(Ex)
                        End Try
                    End If
                End If
            Next
        Catch Ex As Exception
            WriteError(Ex)
        End Try
    End Sub

    Public Sub DiskSpaceTask()
        ' One DiskSpace instance collects the log files of every server; it is completed and
        ' closed only after the loop.
        Dim DS As New DiskSpace()

        DS.ReadAllDiskUse()

        Dim Search As Object = CreateObject("HELM.CServer")
        Dim Reader As Object = Search.SearchEx()
        Dim Service As Object = CreateObject("HELM.CService")
        ' File is declared outside the loop, so after all servers it holds the last log file
        ' processed, and that path goes to CompleteLogFile. It stays Nothing if no server yielded
        ' a file.
        Dim File As FileInfo
        Do While Not Reader.EOF
            Try
                Dim LogPath As String = ""
                Dim MachName As String = Reader("ServerNetBiosName").Value
                Dim Instal As String
                ' Logs are read only for servers where this service search returns at least one
                ' row.
                Dim Result As Object = Service.SearchEx(, , , CInt(Reader("ServerId").Value), , 3)
                If Not Result.EOF() Then
                    Dim Dir As DirectoryInfo
                    Try
                        ' The install folder comes from the remote registry value InstalLocation.
                        ' For example, "D:\Apps\Helm" becomes the admin-share path
                        ' \\MACH\D$\Apps\Helm\System\. Any failure opening the keys falls back to
                        ' the default Helm folder on the drive letter of Instal.
                        Dim Reg As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, MachName).OpenSubKey("SOFTWARE")
                        Dim Web As RegistryKey = Reg.OpenSubKey("WebHostAutomation")
                        Dim Helm As RegistryKey = Web.OpenSubKey("Helm")
                        Dim SysSet As RegistryKey = Helm.OpenSubKey("SystemSettings")
                        Instal = SysSet.GetValue("InstalLocation")
                        Dir = New DirectoryInfo("\\" & MachName & "\" & EnsureSlash(Replace(Instal, ":", "$")) & "System\")
                    Catch ex As Exception
                        Instal = Left(Instal, 1) & ":\Program Files\WebHost Automation\Helm\"
                        Dir = New DirectoryInfo("\\" & MachName & "\" & EnsureSlash(Replace(Instal, ":", "$")) & "System\")
                    End Try
                    LogPath &= Dir.FullName & vbCrLf
                    ' Candidate folders are tried in order: the registry location, the default
                    ' folder on the same drive, then the default folder on C:. Each path tried is
                    ' added to LogPath for the error message.
                    If Not ValidLogLocation(Dir) Then
                        Instal = Left(Instal, 1) & ":\Program Files\WebHost Automation\Helm\"
                        Dir = New DirectoryInfo("\\" & MachName & "\" & EnsureSlash(Replace(Instal, ":", "$")) & "System\")
                        LogPath &= Dir.FullName & vbCrLf
                        If Not ValidLogLocation(Dir) Then
                            Instal = "C:\Program Files\WebHost Automation\Helm\"
                            Dir = New DirectoryInfo("\\" & MachName & "\" & EnsureSlash(Replace(Instal, ":", "$")) & "System\")
                            LogPath &= Dir.FullName & vbCrLf
                        End If
                    End If
                    If ValidLogLocation(Dir) Then
                        For Each File In Dir.GetFiles("hd*.xml")
                            DS.ProcessLogFile(File.FullName)
                        Next
                    Else
                        ' Caught by the Catch below, which logs it and continues with the next
                        ' server.
                        Throw New Exception("Unable to find a path that works to collect disk space for " & MachName & vbCrLf & "Checked: " & LogPath)
                    End If
                End If
                Result.Close()
            Catch ex As Exception
                WriteError(ex)
            End Try
            ' Advancing sits outside the Try, so a failing server never stalls the loop.
            Reader.MoveNext()
        Loop
        Reader.Close()
        Try
            ' When no files were found, the error is logged and DS is still closed afterwards.
            If File Is Nothing Then Throw New Exception("Unable to find any log files")
            DS.CompleteLogFile(File.FullName)
        Catch ex As Exception
            WriteError(ex)
        End Try
        DS.Close()

    End Sub

    ''' <summary>
    ''' A folder counts only if it exists and holds at least one hd*.xml file.
    ''' </summary>
    Private Function ValidLogLocation(ByVal Dir As System.IO.DirectoryInfo) As Boolean
        If Not Dir.Exists Then Return False
        If Dir.GetFiles("hd*.xml").Length > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Trims the text, turns forward slashes into backslashes and ensures one trailing backslash,
    ''' e.g. " C:/Helm " gives "C:\Helm\".
    ''' </summary>
    Private Function EnsureSlash(ByVal Text As String) As String
        Text = Trim(Text)
        Text = Text.Replace("/", "\")
        If Not Right(Text, 1) = "\" Then Text &= "\"
        Return Text
    End Function

    Public Sub UpdateUsers()
        Try
            ProcessUsers()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub UpdateDomains()
        Try
            ProcessDomains()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub UpdateNewsletters()
        Try
            Dim Com As SqlCommand = Connection.CreateCommand
            ' Selects users whose U_Newsletters is 0 and whose account status is 0 or 3. The
            ' Newsletter object is created only when at least one such row exists.
            Com.CommandText = "SELECT * FROM Hex_Users INNER JOIN Account ON Account.AccountNumber=U_AccNum WHERE U_Newsletters=0 AND AccountStatus IN (0,3)"
            Dim Reader As SqlDataReader = Com.ExecuteReader
            Dim Letters As Newsletter
            Do While Reader.Read
                If Letters Is Nothing Then Letters = New Newsletter()
                Letters.BuildSubsForUser(Reader("U_AccNum"))
            Loop
            Reader.Close()
            If Not Letters Is Nothing Then
                Letters.Close()
                ' After building, every user's flag is set to 1, not only the users read above. If
                ' no rows were read, the flag is left untouched.
                Com.CommandText = "UPDATE Hex_Users SET U_Newsletters=1"
                Com.ExecuteNonQuery()
            End If
            ' Subscriptions and flags of accounts no longer in status 0 or 3 are cleared, so those
            ' users match the query above again if their status returns to 0 or 3.
            Com.CommandText = "DELETE FROM Hex_Subscriptions WHERE NOT EXISTS (SELECT * FROM Account WHERE AccountNumber=S_AccNum AND AccountStatus IN (0,3))"
            Com.ExecuteNonQuery()
            Com.CommandText = "UPDATE Hex_Users SET U_Newsletters=0 WHERE NOT EXISTS (SELECT * FROM Account WHERE AccountNumber=U_AccNum AND AccountStatus IN (0,3))"
            Com.ExecuteNonQuery()
            Com.CommandText = "SELECT COUNT(*) FROM Hex_Send"
            ' newssend.exe is started, without waiting for it, whenever Hex_Send has any rows.
            If Com.ExecuteScalar > 0 Then
                Process.Start(Cfg.HexDir & "newssend.exe")
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub CheckLimits()
        Try
            Dim CommandArr As New ArrayList
            Dim Com As SqlCommand = Connection.CreateCommand
            Com.CommandText = "SELECT * FROM LimitProperty WHERE LimitPropertyName='MaxHexWebForwards'"
            Dim Reader As SqlDataReader = Com.ExecuteReader
            ' This Read consumes the first matching row, which is kept. Each further row with the
            ' same name is queued for deletion, so at most one MaxHexWebForwards row remains. With
            ' no matching row, one is inserted instead.
            If Reader.Read Then
                Do While Reader.Read
                    CommandArr.Add("DELETE FROM LimitProperty WHERE LimitPropertyId=" & Reader("LimitPropertyId"))
                Loop
            Else
                CommandArr.Add("INSERT INTO LimitProperty (LimitPropertyName, LimitPropertyDefault, AddOnName, LimitValueType, ServiceTypeId, InterfaceId) VALUES ('MaxHexWebForwards', 0, 'Extra Web Forwarding Domain', 'Num', 3, 0)")
            End If
            ' The reader is closed before the queued commands run, because they use the same
            ' command and connection.
            Reader.Close()
            For Each Sql As String In CommandArr
                Com.CommandText = Sql
                Com.ExecuteNonQuery()
            Next
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Shadows Sub Close()
        MyBase.Close()
    End Sub

End Class
