' Measures how much space each MySQL database attached to a domain takes and records it in
' Hex_DiskSpace. The constructor gets host, port and credentials either from a COM
' service-property lookup or from the server and auth elements of an XML node. It then builds an
' ODBC connection string whose driver depends on another looked-up property. GetUse opens that
' connection on first use and lists the domain's databases through a COM recordset. It keeps those
' of the matching types and service set, sums their table and index sizes from SHOW TABLE STATUS,
' and returns the domain total in kilobytes.
Imports System.Data.SqlClient
Imports NorleVio.Hex.Encryption
Imports System.Data.Odbc
Namespace NorleVio.HEX.DiskSpace

    Friend Class MySqlServer
        Implements iDiskSpaceDatabase

#Region "Member Variables"
        Private Config As HexConfig
        ''' <summary>
        ''' Created only when GetUse opens the connection, then reused by later calls while the
        ''' connection stays open.
        ''' </summary>
        Private Cmd As OdbcCommand

        ' MySql Server Specific
        Private oDatabase As Object
        ''' <summary>
        ''' Only databases whose trimmed ServiceSetId equals this value are measured.
        ''' </summary>
        Private ServiceSetID As String
        ''' <summary>
        ''' Built once in the constructor and left open between GetUse calls.
        ''' </summary>
        Private SQLConn As OdbcConnection

        Private _Autodetect As Boolean
        Private _AuthName As String
        Private _AuthPassword As String
        Private _ServerHost As String
        Private _ServerPort As String

        ''' <summary>
        ''' Returns 0 without the space_mysql module. ADVANCED writes one row per measured database,
        ''' with a count of 1. STANDARD writes one domain row with the number of databases measured,
        ''' even when that number is 0. InsertCommand belongs to the caller, and each insert
        ''' replaces its text and parameters.
        ''' </summary>
        Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As SqlCommand, ByVal Breakdown As Integer) As Decimal Implements iDiskSpaceDatabase.GetUse

            Dim iCount As Integer
            Dim DomainDatabaseSpace As Double = 0
            iCount = 0

            If Config.TheLicence.ModuleAvailable("space_mysql") Then

                ' Cmd is created only here, so it stays Nothing until the first open and then
                ' belongs to this connection.
                If SQLConn.State <> ConnectionState.Open Then
                    SQLConn.Open()
                    Cmd = SQLConn.CreateCommand
                End If

                ' A new COM database object is created on every call and kept in the field.
                oDatabase = CreateObject("HELM.CDatabase")

                Dim oDatabases As Object = oDatabase.SearchDatabaseEx(, DomainId)
                For i As Integer = 1 To oDatabases.RecordCount
                    ' Only records whose DBType reads as 18 or 70 are measured. All others are
                    ' skipped, though MoveNext still advances past them.
                    If oDatabases("DBType").Value.ToString = "18" Or oDatabases("DBType").Value.ToString = "70" Then
                        If CStr(oDatabases("ServiceSetId").Value).Trim = ServiceSetID Then
                            ' Backticks in the name are doubled so it stays one quoted identifier.
                            ' For example, my`db becomes `my``db`.
                            Cmd.CommandText = "SHOW TABLE STATUS FROM `" & CStr(oDatabases("DBName").Value & "").Replace("`", "``") & "`"
                            Dim oReader As OdbcDataReader = Cmd.ExecuteReader
                            Dim DatabaseSpace As Double = 0

                            Try
                                While oReader.Read
                                    ' The lengths are in bytes; a table with 16384 data bytes and
                                    ' 8192 index bytes adds 24. A view has no lengths and adds
                                    ' nothing.
                                    If Not IsDBNull(oReader.Item("Data_Length")) Then DatabaseSpace += ((oReader.Item("Data_Length") + oReader.Item("Index_Length")) / 1024)
                                End While
                            Finally
                                ' The reader must be closed before Cmd runs again, for the next
                                ' database or the next call.
                                oReader.Close()
                            End Try

                            DomainDatabaseSpace += DatabaseSpace
                            iCount += 1

                            ' The per-database row carries this database's kilobytes alone. The
                            ' running total goes only into the STANDARD row and the return value.
                            If Breakdown = dBreakdownType.ADVANCED Then
                                InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (" & _
                                    "@PackageId, @DomainName, 'mysql', @ItemId, @ItemTitle, @Size, 1, 1)"
                                InsertCommand.Parameters.Clear()
                                InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                                InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@ItemId", oDatabases("DatabaseId").Value & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@ItemTitle", oDatabases("DBName").Value & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@Size", DatabaseSpace))
                                InsertCommand.ExecuteNonQuery()
                            End If
                        End If
                    End If
                    ' Runs for every record, whether or not it was measured, so the loop covers
                    ' RecordCount distinct records.
                    oDatabases.MoveNext()
                Next
                oDatabases.Close()

                If Breakdown = dBreakdownType.STANDARD Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (" & _
                        "@PackageId, @DomainName, 'mysql', '', '', @Size, 1, @Count)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                    InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                    InsertCommand.Parameters.Add(New SqlParameter("@Size", DomainDatabaseSpace))
                    ' Passing iCount as Object selects the SqlParameter constructor that takes a
                    ' value, so the number is stored as the parameter's value.
                    InsertCommand.Parameters.Add(New SqlParameter("@Count", CObj(iCount)))
                    InsertCommand.ExecuteNonQuery()
                End If
            End If
            ' The kilobyte total is a Double and is converted to Decimal on return.
            Return DomainDatabaseSpace
        End Function

        ''' <summary>
        ''' With no config node, host, port and credentials are empty and no connection object is
        ''' created.
        ''' </summary>
        Sub New(ByVal Config As HexConfig, ByVal ConfigNode As System.Xml.XmlElement, ByVal ServiceSetId As String)
            Me.Config = Config
            Me.ServiceSetID = ServiceSetId

            Dim oServiceProperty As Object = CreateObject("HELM.CServiceProperty")

            If ConfigNode Is Nothing Then
                ' No config node exists
                _ServerHost = ""
                _ServerPort = ""
                _AuthName = ""
                _AuthPassword = ""

            Else
                ' Yes it does so lets do the loading
                If ConfigNode.GetAttribute("autodetect") = "1" Then
                    _Autodetect = True
                    ' Each autodetect value is looked up by the idc attribute. Only the password
                    ' lookup passes True as the last argument.
                    _ServerHost = oServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBServerIP", , , False)
                    _ServerPort = oServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBServerPort", , , False)
                    _AuthName = oServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBLoginUser", , , False)
                    _AuthPassword = oServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBLoginPassword", , , True)
                Else
                    _Autodetect = False
                    ' Manual mode needs both elements. If either is missing, the variable is
                    ' Nothing and the GetAttribute below throws.
                    Dim Server As System.Xml.XmlElement = ConfigNode.SelectSingleNode("server")
                    Dim Auth As System.Xml.XmlElement = ConfigNode.SelectSingleNode("auth")

                    _ServerHost = Server.GetAttribute("host")
                    _ServerPort = Server.GetAttribute("port")
                    _AuthName = Auth.GetAttribute("username")
                    ' The stored password is passed through DecryptText, so the field always holds
                    ' the usable password.
                    _AuthPassword = DecryptText(Auth.GetAttribute("password"), "")
                End If

                ' The driver is looked up by idc in both modes. The value 3.51 selects the first
                ' connection string, and any other value selects the second, which uses different
                ' key names.
                If oServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBODBCDriver", , , True) = "3.51" Then
                    SQLConn = New OdbcConnection("DRIVER={MySQL ODBC 3.51 Driver};SERVER=" & _
                                                _ServerHost & ";PORT=" & _ServerPort & ";USER=" & _
                                                _AuthName & ";PASSWORD=" & _AuthPassword & ";OPTION=3;")
                Else
                    SQLConn = New OdbcConnection("Driver={mySQL};Server=" & _
                                                 _ServerHost & ";Port=" & _ServerPort & _
                                                 ";Option=131072;Stmt=;Uid=" & _AuthName & ";Pwd=" & _AuthPassword)
                End If
            End If
        End Sub

#End Region

#Region "Public Properties and Methods"
        Public ReadOnly Property Title() As String Implements Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.iDiskSpaceDatabase.Title
            Get
                Return "mysql"
            End Get
        End Property

        Public ReadOnly Property ServerHost() As String Implements iDiskSpaceDatabase.ServerHost
            Get
                Return _ServerHost
            End Get
        End Property
        Public ReadOnly Property ServerPort() As String Implements iDiskSpaceDatabase.ServerPort
            Get
                Return _ServerPort
            End Get
        End Property
        Public ReadOnly Property AuthName() As String Implements iDiskSpaceDatabase.AuthName
            Get
                Return _AuthName
            End Get
        End Property
        ''' <summary>
        ''' Returns the password as held, after decryption in manual mode.
        ''' </summary>
        Public ReadOnly Property AuthPassword() As String Implements iDiskSpaceDatabase.AuthPassword
            Get
                Return _AuthPassword
            End Get
        End Property
        Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpaceDatabase.AutoDetect
            Get
                Return _Autodetect
            End Get
        End Property
        ''' <summary>
        ''' Changes only what the properties report. GetUse still connects with the string built in
        ''' the constructor.
        ''' </summary>
        Public Sub SetConfig(ByVal Autodetect As Boolean, _
            ByVal ServerHost As String, _
            ByVal ServerPort As String, _
            ByVal AuthName As String, _
            ByVal AuthPassword As String) Implements iDiskSpaceDatabase.SetConfig
            _Autodetect = Autodetect
            _ServerHost = ServerHost
            _ServerPort = ServerPort
            _AuthName = AuthName
            _AuthPassword = AuthPassword
        End Sub
#End Region
    End Class

End Namespace
