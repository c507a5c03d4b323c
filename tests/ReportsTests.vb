''' <summary>
''' Seeds one reseller with two customer domains into the shared database once per process and then
''' drives the late-bound reports object through its customer, reseller and domain disk space
''' reports. Each report is read back row by row through Walk into pipe-joined strings, so each test
''' checks ordering, totals, limits and paging with a single array comparison. Disk sizes are stored
''' in units that the reports divide by 1024, so 4096 reads back as 4. Sort, PageSize and
''' StartAtPage stay set on the object and apply to each later report call on it.
''' </summary>
Public Class ReportsTests
    ''' <summary>
    ''' Shared across instances, so the seeding runs only once even though each test builds a new
    ''' instance. It is set before the inserts, so a seeding failure is not retried by later tests.
    ''' </summary>
    Private Shared Made As Boolean

    Public Sub New()
        Host.Licence()
        If Made Then Return
        Made = True
        ' A reseller with two packages of its own and two customers, each with one domain.
        Host.Exec("INSERT INTO PackageType (PackageTypeName) VALUES ('Reseller Plan'); INSERT INTO PackageType (PackageTypeName) VALUES ('Basic')")
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber) VALUES ('repres',1,'ADMIN'),('repc1',2,'repres'),('repc2',2,'repres')")
        ' The first package takes its type through INSERT…SELECT so it reads back as Reseller
        ' Plan; the second package has no type.
        Host.Exec("INSERT INTO Package (AccountNumber, PackageTypeId, FriendlyName) SELECT 'repres', PackageTypeId, 'Reseller' FROM PackageType WHERE PackageTypeName='Reseller Plan'; INSERT INTO Package (AccountNumber, FriendlyName) VALUES ('repres', 'Second')")
        ' Each row holds the customer account, the domain name, the rep_www size and the friendly
        ' name its package is renamed to.
        For Each Item As Object() In New Object()() {New Object() {"repc1", "rep1.example", 3072, "Gold"}, New Object() {"repc2", "rep2.example", 1024, "Silver"}}
            Dim Id As Integer = Host.AddDomain(CStr(Item(1)), CStr(Item(0)))
            Dim Package As Integer = CInt(Host.Scalar("SELECT PackageId FROM HostDomain WHERE DomainId=@p0", Id))
            ' Gold or Silver and the Basic type come back as the FriendlyName and PackageTypeName
            ' columns.
            Host.Exec("UPDATE Package SET FriendlyName=@p1, PackageTypeId=(SELECT PackageTypeId FROM PackageType WHERE PackageTypeName='Basic') WHERE PackageId=@p0", Package, Item(3))
            Host.Exec("INSERT INTO PackageLimit (PackageId, LimitPropertyName, LimitValue) VALUES (@p0, 'MaxDiskSpace', '500')", Package)
            ' The domain gets two items. For rep1.example, 3072 plus 1024 is 4096, and the report
            ' shows that as 4.
            Host.Exec("INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_Size) VALUES (@p0, @p1, 'rep_www', @p2), (@p0, @p1, 'rep_mail', 1024)", Package, Item(1), Item(2))
        Next
    End Sub

    ''' <summary>
    ''' Reads every remaining row of the report currently loaded and joins the named columns of each
    ''' with "|". An empty report gives an empty list.
    ''' </summary>
    Private Shared Function Walk(ByVal Report As Object, ByVal ParamArray Names As String()) As List(Of String)
        Dim Lines As New List(Of String)
        While Report.HasMoreData
            ' An empty list marks the first pass, which moves with FirstItem; each later pass uses
            ' NextItem.
            If Lines.Count = 0 Then Report.FirstItem() Else Report.NextItem()
            Dim Line As New List(Of String)
            For Each Name As String In Names
                Line.Add(Report.Item(Name))
            Next
            Lines.Add(String.Join("|", Line))
        End While
        Return Lines
    End Function

    <Fact>
    Public Sub CustomerReportsSortAndPage()
        Dim Report As Object = CreateObject("NorleVio.Hex.Reports")
        Report.CustomerDiskSpaceReport("rep_www,rep_mail", "repres", False)
        Assert.Equal(1, Report.PageCount)
        ' repc2's total is 1024 plus 1024, which shows as 2. The limit 500 comes from each
        ' package's MaxDiskSpace row.
        Assert.Equal(New String() {"repc1|4|500|Gold|Basic", "repc2|2|500|Silver|Basic"}, Walk(Report, "AccountNumber", "DiskspaceTotal", "DiskspaceLimit", "FriendlyName", "PackageTypeName"))

        Report.Sort = "FriendlyName"
        Report.PageSize = 1
        Report.StartAtPage = 2
        Report.CustomerDiskSpaceReport("rep_www", "", True)
        ' The unfiltered call can also see rows from other data in the database, so only a lower
        ' bound is checked.
        Assert.True(Report.PageCount >= 2)
        ' With PageSize 1, page 2 holds exactly one row.
        Assert.Single(Walk(Report, "AccountNumber"))

        ' A page past the last one lists nothing and counts only the rows there are.
        Report.StartAtPage = 5
        Report.CustomerDiskSpaceReport("rep_www,rep_mail", "repres", False)
        ' PageSize is still 1 from the call above, so the two customer rows make two pages.
        Assert.Equal(2, Report.PageCount)
        Assert.Empty(Walk(Report, "AccountNumber"))
    End Sub

    <Fact>
    Public Sub ResellerAndDomainReportsTotalTheirItems()
        Dim Report As Object = CreateObject("NorleVio.Hex.Reports")
        Report.ResellerDiskSpaceReport("rep_www")
        ' Only rep_www counts here: 3072 plus 1024 gives 4. None of the reseller's own packages
        ' has a limit row, and the limit reads 0.
        Assert.Equal(New String() {"repres|4|0|Reseller Plan"}, Walk(Report, "ResellerAccountNumber", "DiskspaceTotal", "DiskspaceLimit", "PackageTypeName"))

        ' Sorting by domain name puts rep1.example before rep2.example.
        Report.Sort = "DomainName"
        Report.DomainDiskSpaceReport("rep_www,rep_mail", "repres", False, True)
        Assert.Equal(New String() {"rep1.example|repc1|repres|4", "rep2.example|repc2|repres|2"}, Walk(Report, "DomainName", "AccountNumber", "ResellerAccountNumber", "DiskspaceTotal"))
        Report.DomainDiskSpaceReport("rep_mail", "repc2", False, False)
        ' repc2's single 1024 rep_mail item shows as 1, and PackageName reads the Silver friendly
        ' name.
        Assert.Equal(New String() {"rep2.example|Silver|1"}, Walk(Report, "DomainName", "PackageName", "DiskspaceTotal"))
        Report.DomainDiskSpaceReport("rep_mail", "", True, False)
        ' Only the two seeded domains have rep_mail items, so exactly two rows come back.
        Assert.Equal(2, Walk(Report, "DomainId").Count)
    End Sub
End Class
