Imports System.IO

Imports System.Data.SqlClient
Imports System.Data.Odbc


Namespace NorleVio.HEX.DiskSpace
Class Firebird
    Implements iDiskSpaceDatabaseFile
    Private Config As HexConfig
    Private Cmd As OdbcCommand
    Private oDatabase As Object
    Private ServiceSetID As String
    Private SQLConn As OdbcConnection
    Private _Autodetect As Boolean
    Private DataLoc As DirectoryInfo

    ''' <summary>
    ''' Returns the total size in KB of the matching .fdb files, or 0 when the module is not
    ''' licensed. Breakdown 2 writes one row per database, 1 writes one total row, and any other
    ''' value writes nothing.
    ''' </summary>
    Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As SqlCommand, ByVal Breakdown As Integer) As Decimal Implements iDiskSpace.GetUse
        'Get DB Use in Kb
        Dim DBTotalUse As Double = 0
        Dim DBUseInt As Integer
        DBUseInt = 0
        If Config.TheLicence.ModuleAvailable("space_fb") = True Then
            Dim myRecordSet As Object
            Dim myRecord As Integer
            Dim myFileInfo As FileInfo
            Dim DBFileSize As Double
            Dim strDBName As String
            oDatabase = CreateObject("HELM.CDatabase")
            myRecordSet = oDatabase.SearchDatabaseEx(, DomainId, 50)
            For myRecord = 1 To myRecordSet.RecordCount
                ' Only databases on this instance's service set are measured. Others are skipped,
                ' but MoveNext below still steps past them.
                If CStr(myRecordSet("ServiceSetId").Value).Trim = ServiceSetID Then
                    DBFileSize = 0
                    strDBName = EnsureSlash(DataLoc.FullName) & myRecordSet("DBName").Value & ".fdb"
                    myFileInfo = New FileInfo(strDBName)
                    ' This keeps fractional kilobytes, e.g. 1,536 bytes gives 1.5. A file that is
                    ' not there counts 0.
                    If myFileInfo.Exists Then DBFileSize = myFileInfo.Length / 1024
                    DBTotalUse += DBFileSize
                    ' D_Count takes this running number. The third matching database's row carries
                    ' 3, and the total row carries the number matched.
                    DBUseInt += 1
                    If Breakdown = dBreakdownType.ADVANCED Then
                        InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (@PackageId,@DomainName,'fb',@ItemId,@ItemTitle,@Size,1,@Count)"
                        InsertCommand.Parameters.Clear()
                        InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                        InsertCommand.Parameters.AddWithValue("@DomainName", DomainName)
                        InsertCommand.Parameters.AddWithValue("@ItemId", myRecordSet("DatabaseId").Value)
                        InsertCommand.Parameters.AddWithValue("@ItemTitle", myRecordSet("DBName").Value)
                        InsertCommand.Parameters.AddWithValue("@Size", DBFileSize)
                        InsertCommand.Parameters.AddWithValue("@Count", DBUseInt)
                        InsertCommand.ExecuteNonQuery()
                    End If
                End If
                myRecordSet.MoveNext()
            Next
            myRecordSet.Close()
            If Breakdown = dBreakdownType.STANDARD Then
                InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (@PackageId,@DomainName,'fb','','',@Size,1,@Count)"
                InsertCommand.Parameters.Clear()
                InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                InsertCommand.Parameters.AddWithValue("@DomainName", DomainName)
                InsertCommand.Parameters.AddWithValue("@Size", DBTotalUse)
                InsertCommand.Parameters.AddWithValue("@Count", DBUseInt)
                InsertCommand.ExecuteNonQuery()
            End If

        End If
        Return CType(DBTotalUse, Decimal)
    End Function
    Private Function EnsureSlash(ByVal Text As String) As String
        Text = Trim(Text)
        Text = Text.Replace("/", "\")
        If Right(Text, 1) <> "\" Then
            Text += "\"
        End If
        Return Text
    End Function
    Public Sub New(ByVal ServerIP As String, ByVal ServiceSetId As String, ByVal Config As HexConfig)
        Me.Config = Config
        Me.ServiceSetID = ServiceSetId
        Dim StrRoot As String
        StrRoot = "C:\Program Files\Firebird\Firebird_1_5\Data\"
        Try
            Dim SK1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE")
            Dim SK2 As Microsoft.Win32.RegistryKey = SK1.OpenSubKey("TECT Software Ltd")
            Dim SK3 As Microsoft.Win32.RegistryKey = SK2.OpenSubKey("Helm - Firebird")
            Dim SK4 As Microsoft.Win32.RegistryKey = SK3.OpenSubKey("Settings")
            Dim SK5 As Microsoft.Win32.RegistryKey = SK4.OpenSubKey(ServerIP)
            StrRoot = SK5.GetValue("Database Location", StrRoot)
        Catch
        End Try
        ' This runs after the per-server lookup, so a general Settings value, when present,
        ' overrides the per-server one. A missing key makes OpenSubKey return Nothing, and the
        ' next call on it throws; the catch then keeps the earlier root.
        Try
            Dim SK1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE")
            Dim SK2 As Microsoft.Win32.RegistryKey = SK1.OpenSubKey("TECT Software Ltd")
            Dim SK3 As Microsoft.Win32.RegistryKey = SK2.OpenSubKey("Helm - Firebird")
            Dim SK4 As Microsoft.Win32.RegistryKey = SK3.OpenSubKey("Settings")
            StrRoot = SK4.GetValue("Database Location", StrRoot)
        Catch
        End Try
        ' The drive colon becomes the admin share. For example, root "D:\Fb\Data\" on server SRV1
        ' gives "\\SRV1\D$\Fb\Data\". The .fdb files must be readable over that share.
        DataLoc = New DirectoryInfo("\\" & ServerIP & "\" & Replace(StrRoot, ":", "$"))
    End Sub

    Public ReadOnly Property Title() As String Implements iDiskSpace.Title
        Get
            Return "fb"
        End Get
    End Property
    Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpace.AutoDetect
        Get
            Return _Autodetect
        End Get
    End Property
    Public Sub SetConfig() Implements iDiskSpaceDatabaseFile.SetConfig

    End Sub

End Class
End Namespace
