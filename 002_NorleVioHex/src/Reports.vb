' Builds paged disk-space reports from SQL Server and hands their rows, one at a time, to COM
' callers. Each report method first checks the "space" module. It then turns the comma-separated
' item types into numbered SQL parameters, picks a query variant and an ORDER BY column from Sort,
' and reads the results: earlier pages are skipped, up to PageSize rows are loaded into Items as
' ListDictionary records, and the remaining rows are only counted, so ItemCount holds the full
' total. Callers set Sort, PageSize and StartAtPage before running a report, then call NextItem
' while HasMoreData is true and read fields through Item. PageCount is derived from ItemCount and
' PageSize, and the package-based reports also ask HELM.CLimit for each row's disk limit.
Imports System.Data.SqlClient

<ComClass("AB8C66BA-F9E2-47fd-B002-1662C4D8693B")> Public Class Reports
    Inherits HexObj

    Private _Sort As String = ""
    Private _PageSize As Integer = 25
    Private _StartAtPage As Integer = 1
    ''' <summary>
    ''' Total number of rows the last report's query returned across all pages, not just the loaded
    ''' page. Each report resets it to zero before querying.
    ''' </summary>
    Private ItemCount As Integer = 0
    ''' <summary>
    ''' Rows of the loaded page not yet consumed, each a ListDictionary keyed by field name.
    ''' NextItem takes them from the front.
    ''' </summary>
    Private Items As New ArrayList
    ''' <summary>
    ''' The row last taken by NextItem. It stays Nothing until the first NextItem call, so reading
    ''' Item before that raises a NullReferenceException.
    ''' </summary>
    Private CurrentItem As System.Collections.Specialized.ListDictionary = Nothing

    Public Sub New()
        MyBase.New(False)
    End Sub

    Overloads Sub Close()
        MyBase.Close()
    End Sub

    ReadOnly Property Item(ByVal Name As String) As String
        Get
            ' A ListDictionary returns Nothing for a missing key, and key names differ per report.
            ' Stored values are strings except DiskspaceLimit, a Double that is converted to
            ' String on return.
            Return CurrentItem(Name)
        End Get
    End Property

    Property Sort() As String
        Get
            Return _Sort
        End Get
        Set(ByVal value As String)
            _Sort = value
        End Set
    End Property

    Property PageSize() As Integer
        Get
            Return _PageSize
        End Get
        Set(ByVal Value As Integer)
            _PageSize = Value
        End Set
    End Property

    Property StartAtPage() As Integer
        Get
            Return _StartAtPage
        End Get
        Set(ByVal Value As Integer)
            _StartAtPage = Value
        End Set
    End Property

    ReadOnly Property PageCount() As Integer
        Get
            ' Rounds the page count up. With ItemCount 51 and PageSize 25, Page is 2.04 and Int
            ' gives 2, which is below 2.04, so the result is 3. With ItemCount 50, Page is exactly
            ' 2 and the result is 2.
            Dim Page As Double = ItemCount / PageSize
            If Int(Page) < Page Then
                Return Int(Page) + 1
            Else
                Return Int(Page)
            End If
        End Get
    End Property

    ReadOnly Property HasMoreData() As Integer
        Get
            ' Stays true while unconsumed rows remain. After a 25-row page and 25 NextItem calls
            ' it becomes false.
            Return Items.Count <> 0
        End Get
    End Property

    Sub FirstItem()
        ' Behaves exactly like NextItem and does not rewind: rows already taken from Items are
        ' gone.
        NextItem()
    End Sub

    Sub NextItem()
        ' Empties the previously returned row in place, so any reference to it still held by a
        ' caller becomes empty too.
        If Not CurrentItem Is Nothing Then CurrentItem.Clear()

        ' Items must not be empty here, otherwise Items(0) throws ArgumentOutOfRangeException.
        ' This is why callers check HasMoreData first.
        CurrentItem = Items(0)
        Items.RemoveAt(0)
    End Sub

    Private iUseHelmData As Boolean

    Sub UseHelmData()
        iUseHelmData = True
    End Sub

    Sub UseHexData()
        iUseHelmData = False
    End Sub

    Sub ResellerDiskSpaceReport(ByVal ReportItems As String)
        Try
            ' The check throws before Items or ItemCount change, so the previous report's rows
            ' stay in place when the module is unavailable.
            If Not ModuleAvailable("space") Then Throw New Exception("Module Unavailable")

            ' Only placeholder names go into the SQL text, and the raw values are bound as
            ' parameters. For example, "1,3" gives the values "1" and "3" and the IN list
            ' "@ReportItem0,@ReportItem1". An empty string gives one empty value.
            Dim ItemValues() As String = ReportItems.Split(",")
            Dim ParamNames(UBound(ItemValues)) As String
            For i As Integer = LBound(ItemValues) To UBound(ItemValues)
                ParamNames(i) = "@ReportItem" & i
            Next
            ReportItems = Join(ParamNames, ",")

            ' Clearing Items and resetting ItemCount keeps rows from a previous report out of this
            ' one. CurrentItem is not touched.
            Items.Clear()

            ItemCount = 0

            Dim oCommand As SqlCommand = Connection.CreateCommand
            For i As Integer = LBound(ItemValues) To UBound(ItemValues)
                oCommand.Parameters.AddWithValue(ParamNames(i), ItemValues(i))
            Next

            ' Late-bound COM object that is queried once per loaded row for that row's disk limit.
            Dim oLimit = CreateObject("HELM.CLimit")

            ' Each customer package's disk rows are linked through its account to the reseller
            ' account, then to every package the reseller owns (P2). Sizes are summed per reseller
            ' account and reseller package, and the sum is divided by 1024.
            oCommand.CommandText = "SELECT SUM(D_Size) / 1024 AS DiskSpace, " & _
                "A1.ResellerAccountNumber AS pAccountNumber, " & _
                "PT2.PackageTypeName as pPackageTypeName, " & _
                "P2.PackageId AS pPackageId " & _
                "FROM (Hex_Diskspace INNER JOIN Package " & _
                "ON Hex_DiskSpace.D_PackageId = Package.PackageId) " & _
                "INNER JOIN PackageType ON Package.PackageTypeId = PackageType.PackageTypeID " & _
                "INNER JOIN Account AS A1 ON A1.AccountNumber = Package.AccountNumber " & _
                "INNER JOIN Package AS P2 ON A1.ResellerAccountNumber = P2.AccountNumber " & _
                "INNER JOIN PackageType AS PT2 ON P2.PackageTypeId = PT2.PackageTypeId " & _
                "WHERE D_ItemType IN (" & ReportItems & ") " & _
                "GROUP BY A1.ResellerAccountNumber, P2.PackageId, PT2.PackageTypeName " & _
                "ORDER BY "

            ' Only these exact Sort values choose a column, and the Sort text itself never enters
            ' the SQL. Anything else, including the default empty string, sorts by DiskSpace
            ' descending.
            Select Case Sort
                Case "ResellerAccountNumber"
                    oCommand.CommandText &= "A1.ResellerAccountNumber"
                Case "PackageTypeName"
                    oCommand.CommandText &= "PT2.PackageTypeName"
                Case Else
                    oCommand.CommandText &= "DiskSpace DESC"
            End Select

            Dim oReader As SqlDataReader = oCommand.ExecuteReader()

            ' Paging happens on the client. Rows before the requested page are read and thrown
            ' away, but still counted, so ItemCount ends up as the full row count. For
            ' example, with PageSize 25 and StartAtPage 3, up to 50 rows are skipped.
            For i = 1 To PageSize * (StartAtPage - 1)
                If Not oReader.Read() Then Exit For
                ItemCount += 1
            Next
            Dim MaxDiskSpace As Double
            While oReader.Read = True
                ' The Usage result is split on "||" and its first piece is parsed as a Double. If
                ' that piece is not numeric, Double.Parse throws and the report stops in the
                ' Catch, leaving a partial page in Items.
                MaxDiskSpace = Double.Parse(Split(oLimit.Usage(2, Integer.Parse(oReader.Item("pPackageId")), "MaxDiskSpace"), "||")(0))

                Dim Properties As New System.Collections.Specialized.ListDictionary
                Properties("ResellerAccountNumber") = CStr(oReader("pAccountNumber"))
                Properties("DiskspaceTotal") = CStr(oReader("DiskSpace"))
                Properties("DiskspaceLimit") = MaxDiskSpace
                Properties("PackageTypeName") = CStr(oReader("pPackageTypeName"))
                Items.Add(Properties)

                ItemCount += 1
                ' Stops once the page is full; the row that filled it has already been counted.
                If Items.Count >= PageSize Then Exit While
            End While
            ' Reads the rest of the rows only to count them. With 60 rows, PageSize 25 and
            ' StartAtPage 1, 25 rows are loaded, 35 more are counted here, and ItemCount ends at
            ' 60.
            While oReader.Read()
                ItemCount += 1
            End While
            oReader.Close()
        Catch ex As Exception
            ' The error goes to WriteError and is then rethrown to the caller, so Items may still
            ' hold whatever rows were loaded before the failure.
            WriteError(ex)
            Throw ex
        End Try
    End Sub

    Sub CustomerDiskSpaceReport(ByVal ReportItems As String, ByVal Username As String, ByVal Admin As Boolean)
        Try
            If Not ModuleAvailable("space") Then Throw New Exception("Module Unavailable")

            ' Same parameter expansion as in ResellerDiskSpaceReport: placeholders go into the IN
            ' list and the values are bound separately.
            Dim ItemValues() As String = ReportItems.Split(",")
            Dim ParamNames(UBound(ItemValues)) As String
            For i As Integer = LBound(ItemValues) To UBound(ItemValues)
                ParamNames(i) = "@ReportItem" & i
            Next
            ReportItems = Join(ParamNames, ",")

            Items.Clear()

            ItemCount = 0

            Dim oCommand As SqlCommand = Connection.CreateCommand
            For i As Integer = LBound(ItemValues) To UBound(ItemValues)
                oCommand.Parameters.AddWithValue(ParamNames(i), ItemValues(i))
            Next

            Dim oLimit = CreateObject("HELM.CLimit")
            ' Admin reports every package. Otherwise only packages whose account's
            ' ResellerAccountNumber equals Username are included. Both variants sum sizes per
            ' package.
            If Admin = True Then
                oCommand.CommandText = "SELECT SUM(D_Size) / 1024 AS DiskSpace, " & _
                    "Package.FriendlyName AS pPackageName, " & _
                    "Package.AccountNumber AS pAccountNumber, " & _
                    "PackageType.PackageTypeName as pPackageTypeName, " & _
                    "Package.PackageId AS pPackageId " & _
                    "FROM (Hex_Diskspace INNER JOIN Package " & _
                    "ON Hex_DiskSpace.D_PackageId = Package.PackageId) " & _
                    "INNER JOIN PackageType ON Package.PackageTypeId = PackageType.PackageTypeID " & _
                    "WHERE D_ItemType IN (" & ReportItems & ") " & _
                    "GROUP BY Package.AccountNumber, Package.PackageId, Package.FriendlyName, PackageType.PackageTypeName " & _
                    "ORDER BY "
            Else
                oCommand.CommandText = "SELECT SUM(D_Size) / 1024 AS DiskSpace, " & _
                    "Package.FriendlyName AS pPackageName, " & _
                    "Package.AccountNumber AS pAccountNumber, " & _
                    "PackageType.PackageTypeName as pPackageTypeName, " & _
                    "Package.PackageId AS pPackageId " & _
                    "FROM (Hex_Diskspace INNER JOIN Package " & _
                    "ON Hex_DiskSpace.D_PackageId = Package.PackageId) " & _
                    "INNER JOIN PackageType ON Package.PackageTypeId = PackageType.PackageTypeID " & _
                    "INNER JOIN Account AS A1 ON A1.AccountNumber = Package.AccountNumber " & _
                    "WHERE D_ItemType IN (" & ReportItems & ") AND A1.ResellerAccountNumber=@Username " & _
                    "GROUP BY Package.AccountNumber, Package.PackageId, Package.FriendlyName, PackageType.PackageTypeName " & _
                    "ORDER BY "
                ' A Nothing Username is sent as an empty string, which matches only accounts whose
                ' ResellerAccountNumber is the empty string.
                oCommand.Parameters.AddWithValue("@Username", If(Username, ""))
            End If

            ' The accepted Sort names here are AccountNumber, PackageTypeName and FriendlyName.
            ' "ResellerAccountNumber" from the reseller report falls through to DiskSpace
            ' descending.
            Select Case Sort
                Case "AccountNumber"
                    oCommand.CommandText &= "Package.AccountNumber"
                Case "PackageTypeName"
                    oCommand.CommandText &= "PackageType.PackageTypeName"
                Case "FriendlyName"
                    oCommand.CommandText &= "Package.FriendlyName"
                Case Else
                    oCommand.CommandText &= "DiskSpace DESC"
            End Select

            Dim oReader As SqlDataReader = oCommand.ExecuteReader()

            ' Same client-side paging as in ResellerDiskSpaceReport: skipped rows are still
            ' counted into ItemCount.
            For i = 1 To PageSize * (StartAtPage - 1)
                If Not oReader.Read() Then Exit For
                ItemCount += 1
            Next
            Dim MaxDiskSpace As Double
            While oReader.Read = True
                ' Here the limit is looked up for the customer's own package, not for a reseller
                ' package.
                MaxDiskSpace = Double.Parse(Split(oLimit.Usage(2, Integer.Parse(oReader("pPackageId")), "MaxDiskSpace"), "||")(0))

                Dim Properties As New System.Collections.Specialized.ListDictionary
                Properties("AccountNumber") = CStr(oReader("pAccountNumber"))
                Properties("DiskspaceTotal") = CStr(oReader("DiskSpace"))
                Properties("DiskspaceLimit") = MaxDiskSpace
                Properties("PackageTypeName") = CStr(oReader("pPackageTypeName"))
                Properties("FriendlyName") = CStr(oReader("pPackageName"))
                Items.Add(Properties)

                ItemCount += 1
                If Items.Count >= PageSize Then Exit While
            End While
            While oReader.Read()
                ItemCount += 1
            End While
            oReader.Close()
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Admin takes precedence over Reseller, which means Reseller is only checked when Admin is
    ''' false. Domains are then scoped to all accounts, to one reseller's customers, or to the
    ''' Username account itself.
    ''' </summary>
    Sub DomainDiskSpaceReport(ByVal ReportItems As String, ByVal Username As String, ByVal Admin As Boolean, ByVal Reseller As Boolean)
        Try
            If Not ModuleAvailable("space") Then Throw New Exception("Module Unavailable")

            Dim ItemValues() As String = ReportItems.Split(",")
            Dim ParamNames(UBound(ItemValues)) As String
            For i As Integer = LBound(ItemValues) To UBound(ItemValues)
                ParamNames(i) = "@ReportItem" & i
            Next
            ReportItems = Join(ParamNames, ",")

            Items.Clear()

            ItemCount = 0

            Dim oCommand As SqlCommand = Connection.CreateCommand
            For i As Integer = LBound(ItemValues) To UBound(ItemValues)
                oCommand.Parameters.AddWithValue(ParamNames(i), ItemValues(i))
            Next

            ' In every variant, the P2 join keeps only accounts whose reseller account owns at
            ' least one package. The HostDomain join by name supplies DomainId, so disk rows whose
            ' domain name is absent from HostDomain drop out.
            If Admin = True Then
                oCommand.CommandText = "SELECT SUM(D_Size) / 1024 AS DiskSpace, " & _
                            "HostDomain.DomainId as pDomainId, " & _
                            "D_DomainName AS DomainName, " & _
                            "A1.AccountNumber AS pAccountNumber, " & _
                            "A1.ResellerAccountNumber AS pResellerAccountNumber " & _
                            "FROM (Hex_Diskspace INNER JOIN Package " & _
                            "ON Hex_DiskSpace.D_PackageId = Package.PackageId) " & _
                            "INNER JOIN Account AS A1 ON A1.AccountNumber = Package.AccountNumber " & _
                            "INNER JOIN (SELECT DISTINCT AccountNumber FROM Package) AS P2 ON A1.ResellerAccountNumber = P2.AccountNumber " & _
                            "INNER JOIN HostDomain ON HostDomain.DomainName = Hex_Diskspace.D_DomainName " & _
                            "WHERE D_ItemType IN (" & ReportItems & ") " & _
                            "GROUP BY D_DomainName, HostDomain.DomainId, Package.FriendlyName, A1.AccountNumber, A1.ResellerAccountNumber " & _
                            "ORDER BY "
            ElseIf Reseller Then
                ' Same query as the Admin variant, plus a filter on the reseller account.
                oCommand.CommandText = "SELECT SUM(D_Size) / 1024 AS DiskSpace, " & _
                            "HostDomain.DomainId as pDomainId, " & _
                            "D_DomainName AS DomainName, " & _
                            "A1.AccountNumber AS pAccountNumber, " & _
                            "A1.ResellerAccountNumber AS pResellerAccountNumber " & _
                            "FROM (Hex_Diskspace INNER JOIN Package " & _
                            "ON Hex_DiskSpace.D_PackageId = Package.PackageId) " & _
                            "INNER JOIN Account AS A1 ON A1.AccountNumber = Package.AccountNumber " & _
                            "INNER JOIN (SELECT DISTINCT AccountNumber FROM Package) AS P2 ON A1.ResellerAccountNumber = P2.AccountNumber " & _
                            "INNER JOIN HostDomain ON HostDomain.DomainName = Hex_Diskspace.D_DomainName " & _
                            "WHERE D_ItemType IN (" & ReportItems & ") " & _
                            "AND A1.ResellerAccountNumber=@Username" & _
                            " GROUP BY D_DomainName, HostDomain.DomainId, Package.FriendlyName, A1.AccountNumber, A1.ResellerAccountNumber " & _
                            "ORDER BY "
                oCommand.Parameters.AddWithValue("@Username", If(Username, ""))
            Else
                ' This is the only variant that selects pPackageName, and its filter is the
                ' account itself rather than its reseller.
                oCommand.CommandText = "SELECT SUM(D_Size) / 1024 AS DiskSpace, " & _
                            "Package.FriendlyName AS pPackageName, " & _
                            "HostDomain.DomainId as pDomainId, " & _
                            "D_DomainName AS DomainName, " & _
                            "A1.AccountNumber AS pAccountNumber, " & _
                            "A1.ResellerAccountNumber AS pResellerAccountNumber " & _
                            "FROM (Hex_Diskspace INNER JOIN Package " & _
                            "ON Hex_DiskSpace.D_PackageId = Package.PackageId) " & _
                            "INNER JOIN Account AS A1 ON A1.AccountNumber = Package.AccountNumber " & _
                            "INNER JOIN (SELECT DISTINCT AccountNumber FROM Package) AS P2 ON A1.ResellerAccountNumber = P2.AccountNumber " & _
                            "INNER JOIN HostDomain ON HostDomain.DomainName = Hex_Diskspace.D_DomainName " & _
                            "WHERE D_ItemType IN (" & ReportItems & ") " & _
                            "AND A1.AccountNumber=@Username" & _
                            " GROUP BY D_DomainName, HostDomain.DomainId, Package.FriendlyName, A1.AccountNumber, A1.ResellerAccountNumber " & _
                            "ORDER BY "
                oCommand.Parameters.AddWithValue("@Username", If(Username, ""))
            End If

            ' The accepted Sort names are AccountNumber, ResellerAccountNumber, DomainName and
            ' PackageName. Any other value sorts by DiskSpace descending.
            Select Case Sort
                Case "AccountNumber"
                    oCommand.CommandText &= "A1.AccountNumber"
                Case "ResellerAccountNumber"
                    oCommand.CommandText &= "A1.ResellerAccountNumber"
                Case "DomainName"
                    oCommand.CommandText &= "D_DomainName"
                Case "PackageName"
                    oCommand.CommandText &= "Package.FriendlyName"
                Case Else
                    oCommand.CommandText &= "DiskSpace DESC"
            End Select

            Dim oReader As SqlDataReader = oCommand.ExecuteReader()

            For i = 1 To PageSize * (StartAtPage - 1)
                If Not oReader.Read() Then Exit For
                ItemCount += 1
            Next
            ' Unlike the package reports, this loop makes no limit lookup, so rows carry no
            ' DiskspaceLimit key.
            While oReader.Read = True
                Dim Properties As New System.Collections.Specialized.ListDictionary
                Properties("AccountNumber") = CStr(oReader("pAccountNumber"))
                Properties("DomainName") = CStr(oReader("DomainName"))
                Properties("DomainId") = CStr(oReader("pDomainId"))
                Properties("ResellerAccountNumber") = CStr(oReader("pResellerAccountNumber"))
                Properties("DiskspaceTotal") = CStr(oReader("DiskSpace"))
                ' In the Admin and Reseller variants the pPackageName column does not exist, so
                ' reading it throws. The empty Catch skips it, which leaves no PackageName key,
                ' and Item("PackageName") then returns Nothing.
                Try
                    Properties("PackageName") = CStr(oReader("pPackageName"))
                Catch
                End Try
                Items.Add(Properties)

                ItemCount += 1
                ' Same page cutoff as the other reports: the row that fills the page is already
                ' counted.
                If Items.Count >= PageSize Then Exit While
            End While
            ' Remaining rows are counted but not stored, so PageCount reflects the full result.
            While oReader.Read()
                ItemCount += 1
            End While
            oReader.Close()
        Catch ex As Exception
            ' Logged and rethrown as in the other reports; Items may hold a partial page.
            WriteError(ex)
            Throw ex
        End Try
    End Sub
End Class
