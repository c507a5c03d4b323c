' Stand-in for the COM+ catalog (COMAdmin.COMAdminCatalog), which is not on this machine: only
' the members that the updater calls. The catalog is kept in the XML file that the environment
' setting COMPLUS_CATALOG names (else comadmin.xml beside this library): <collection name="">
' elements holding <object key=""> elements, each with its <value name=""> fields and the
' collections below it (Roles, UsersInRole, Components, RolesForComponent).
Imports System.Xml

Namespace COMAdmin

    Public Class COMAdminCatalog
        Private ReadOnly Doc As New XmlDocument

        Public Sub New()
            If IO.File.Exists(File) Then Doc.Load(File) Else Doc.LoadXml("<catalog/>")
        End Sub

        Friend Shared ReadOnly Property File() As String
            Get
                Dim Name As String = Environment.GetEnvironmentVariable("COMPLUS_CATALOG")
                If String.IsNullOrEmpty(Name) Then Name = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(COMAdminCatalog).Assembly.Location), "comadmin.xml")
                Return Name
            End Get
        End Property

        Public Function GetCollection(ByVal Name As String) As CatalogCollection
            Return New CatalogCollection(Doc.DocumentElement, Name)
        End Function

        ''' <summary>Nothing runs here to stop; an application the catalog lacks is an error, as in COM+.</summary>
        Public Sub ShutdownApplication(ByVal Name As String)
            For Each App As CatalogObject In GetCollection("Applications").Items
                If App.Name = Name Then Return
            Next
            Throw New ArgumentException("The application " & Name & " is not in the catalog")
        End Sub
    End Class

    Public Class CatalogCollection
        Private ReadOnly Element As XmlElement

        Friend Sub New(ByVal Parent As XmlElement, ByVal Name As String)
            Element = CType(Parent.SelectSingleNode("collection[@name='" & Name & "']"), XmlElement)
            If Element Is Nothing Then
                Element = Parent.OwnerDocument.CreateElement("collection")
                Element.SetAttribute("name", Name)
                Parent.AppendChild(Element)
            End If
        End Sub

        Friend ReadOnly Property Items() As List(Of CatalogObject)
            Get
                Items = New List(Of CatalogObject)
                For Each Node As XmlElement In Element.SelectNodes("object")
                    Items.Add(New CatalogObject(Node))
                Next
            End Get
        End Property

        ''' <summary>The catalog is read whole when it is created.</summary>
        Public Sub Populate()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As CatalogObject
            Return Items(Index)
        End Function

        Public Function Add() As CatalogObject
            Dim Node As XmlElement = Element.OwnerDocument.CreateElement("object")
            Node.SetAttribute("key", Guid.NewGuid.ToString("B"))
            Element.AppendChild(Node)
            Return New CatalogObject(Node)
        End Function

        Public Sub Remove(ByVal Index As Integer)
            Element.RemoveChild(Items(Index).Node)
        End Sub

        Public Function SaveChanges() As Integer
            Element.OwnerDocument.Save(COMAdminCatalog.File)
            Return Count
        End Function

        Public Function GetCollection(ByVal Name As String, ByVal Key As Object) As CatalogCollection
            Return New CatalogCollection(CType(Element.SelectSingleNode("object[@key='" & CStr(Key) & "']"), XmlElement), Name)
        End Function
    End Class

    Public Class CatalogObject
        Friend ReadOnly Node As XmlElement

        Friend Sub New(ByVal Node As XmlElement)
            Me.Node = Node
        End Sub

        Public ReadOnly Property Key() As String
            Get
                Return Node.GetAttribute("key")
            End Get
        End Property

        ''' <summary>The Name field, or User for a role's members.</summary>
        Public ReadOnly Property Name() As String
            Get
                Return CStr(If(Value("Name"), Value("User")))
            End Get
        End Property

        Public Property Value(ByVal Field As String) As Object
            Get
                Dim Item As XmlElement = CType(Node.SelectSingleNode("value[@name='" & Field & "']"), XmlElement)
                If Item Is Nothing Then Return Nothing
                Return Item.InnerText
            End Get
            Set(ByVal NewValue As Object)
                Dim Item As XmlElement = CType(Node.SelectSingleNode("value[@name='" & Field & "']"), XmlElement)
                If Item Is Nothing Then
                    Item = Node.OwnerDocument.CreateElement("value")
                    Item.SetAttribute("name", Field)
                    Node.PrependChild(Item)
                End If
                Item.InnerText = CStr(NewValue)
            End Set
        End Property
    End Class

End Namespace
