''' <summary>
''' The COM+ application of the add-on, through the COM+ catalog (COMAdmin.COMAdminCatalog): its
''' collections Applications, Roles, UsersInRole, Components and RolesForComponent.
''' </summary>
Module COMPlus

    ''' <summary>
    ''' A new catalog object is made on each call. With an empty Server it works on the local
    ''' machine; otherwise Connect aims it at that server.
    ''' </summary>
    Private Function Catalog(ByVal Server As String) As Object
        Catalog = CreateObject("COMAdmin.COMAdminCatalog")
        If Server <> "" Then Catalog.Connect(Server)
    End Function

    ''' <summary>
    ''' The collection is populated before it is returned, because a COMAdmin collection holds no
    ''' items until Populate reads them.
    ''' </summary>
    Private Function Applications(ByVal Server As String) As Object
        Applications = Catalog(Server).GetCollection("Applications")
        Applications.Populate()
    End Function

    ''' <summary>The index of the item named Name, or -1.</summary>
    Private Function IndexOf(ByVal Collection As Object, ByVal Name As String) As Integer
        ' Names are compared exactly, and with duplicates the first, lowest index wins.
        For Index As Integer = 0 To CInt(Collection.Count) - 1
            If CStr(Collection.Item(Index).Name) = Name Then Return Index
        Next
        Return -1
    End Function

    ''' <summary>The collection named Name below the item named Parent, populated.</summary>
    Private Function Below(ByVal Collection As Object, ByVal Parent As String, ByVal Name As String) As Object
        Dim Index As Integer = IndexOf(Collection, Parent)
        If Index < 0 Then Throw New ArgumentException(Parent & " is not in the COM+ catalog")
        ' Child collections are reached through the parent item's Key, so a missing parent throws
        ' here rather than giving an empty collection.
        Below = Collection.GetCollection(Name, Collection.Item(Index).Key)
        Below.Populate()
    End Function

    Private Sub AddNamed(ByVal Collection As Object, ByVal Field As String, ByVal Value As String)
        Dim Item As Object = Collection.Add()
        Item.Value(Field) = Value
        ' Without SaveChanges, the new item would not be written to the catalog.
        Collection.SaveChanges()
    End Sub

    Public Sub StopComPlusApplication(ByVal AppName As String, ByVal Server As String)
        Catalog(Server).ShutdownApplication(AppName)
    End Sub

    Public Sub DelComPlusApplication(ByVal AppName As String, ByVal Server As String)
        Dim Apps As Object = Applications(Server)
        Dim Index As Integer = IndexOf(Apps, AppName)
        ' Remove works by index, so the name is looked up first, and an unknown application throws
        ' before anything is changed.
        If Index < 0 Then Throw New ArgumentException(AppName & " is not in the COM+ catalog")
        Apps.Remove(Index)
        Apps.SaveChanges()
    End Sub

    Public Sub AddComPlusApplication(ByVal AppName As String, ByVal Description As String, ByVal Server As String)
        Dim Apps As Object = Applications(Server)
        Dim App As Object = Apps.Add()
        App.Value("Name") = AppName
        App.Value("Description") = Description
        Apps.SaveChanges()
    End Sub

    Public Sub AddComPlusAppRole(ByVal AppName As String, ByVal RoleName As String, ByVal Server As String)
        AddNamed(Below(Applications(Server), AppName, "Roles"), "Name", RoleName)
    End Sub

    Public Sub AddComPlusAppRoleMember(ByVal AppName As String, ByVal RoleName As String, ByVal Member As String, ByVal Server As String)
        ' This goes two levels down: the application's Roles, then the role's UsersInRole, whose
        ' members are named by the User field, not Name.
        AddNamed(Below(Below(Applications(Server), AppName, "Roles"), RoleName, "UsersInRole"), "User", Member)
    End Sub

    Public Sub AddRoleToComponent(ByVal AppName As String, ByVal Component As String, ByVal RoleName As String)
        ' This always uses the local catalog, because this method takes no Server argument.
        AddNamed(Below(Below(Applications(""), AppName, "Components"), Component, "RolesForComponent"), "Name", RoleName)
    End Sub

End Module
