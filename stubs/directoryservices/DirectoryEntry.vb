' Stand-in for IIS's metabase as seen through System.DirectoryServices (IIS and ADSI are not
' on this machine). Only the members that hex.dll calls. The metabase is an XML file named by
' the environment setting IIS_METABASE (else metabase.xml beside this library): nested <key
' name="" class=""> elements for the path after "IIS://", each holding <property name="">
' elements with one <value> per value. Property names match without regard to case, as IIS's do.
' A key shows, for an inheritable property that it does not set, the nearest parent's values;
' an entry for a key that does not exist, or for a path not in ADSI's IIS://server/... form,
' fails, as IIS's do, when it is read or committed.
Imports System.Xml

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Private ReadOnly _Path As String()
        Private ReadOnly _Node As XmlElement
        Private ReadOnly _Properties As New PropertyCollection
        ' The properties of hex.dll's that IIS lets a key inherit.
        Private Shared ReadOnly Inheritable As String() = {"DefaultDoc", "AspEnableParentPaths", "ScriptMaps", "HttpRedirect"}

        Public Sub New(ByVal Path As String)
            If Not Path.StartsWith("IIS://", StringComparison.OrdinalIgnoreCase) Then Return
            _Path = Path.Substring(6).Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            _Node = FindKey(Load())
            Dim Key As XmlElement = _Node
            Do While Key IsNot Nothing AndAlso Key.Name = "key"
                For Each Prop As XmlElement In Key.SelectNodes("property")
                    Dim Name As String = Prop.GetAttribute("name")
                    If Key IsNot _Node AndAlso (_Properties.Contains(Name) OrElse Not Array.Exists(Inheritable, Function(I) String.Equals(I, Name, StringComparison.OrdinalIgnoreCase))) Then Continue For
                    For Each Value As XmlElement In Prop.SelectNodes("value")
                        _Properties(Name).Values.Add(Value.InnerText)
                    Next
                Next
                Key = TryCast(Key.ParentNode, XmlElement)
            Loop
        End Sub

        ''' <summary>What ADSI throws for a path it cannot parse, and IIS for a key that does not exist.</summary>
        Private Function NotFound() As Runtime.InteropServices.COMException
            If _Path Is Nothing Then Return New Runtime.InteropServices.COMException("Unknown error (0x80005000)", &H80005000)
            Return New Runtime.InteropServices.COMException("The system cannot find the path specified.", &H80070003)
        End Function

        Private Shared ReadOnly Property File() As String
            Get
                Dim Name As String = Environment.GetEnvironmentVariable("IIS_METABASE")
                If String.IsNullOrEmpty(Name) Then Name = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DirectoryEntry).Assembly.Location), "metabase.xml")
                Return Name
            End Get
        End Property

        Private Shared Function Load() As XmlDocument
            Dim Doc As New XmlDocument
            If IO.File.Exists(File) Then Doc.Load(File) Else Doc.LoadXml("<metabase/>")
            Return Doc
        End Function

        Private Function FindKey(ByVal Doc As XmlDocument) As XmlElement
            Dim Node As XmlElement = Doc.DocumentElement
            For Each Name As String In _Path
                Dim Child As XmlElement = Nothing
                For Each Key As XmlElement In Node.SelectNodes("key")
                    If String.Equals(Key.GetAttribute("name"), Name, StringComparison.OrdinalIgnoreCase) Then Child = Key
                Next
                If Child Is Nothing Then Return Nothing
                Node = Child
            Next
            Return Node
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return _Path(_Path.Length - 1)
            End Get
        End Property

        Public ReadOnly Property SchemaClassName() As String
            Get
                If _Node Is Nothing Then Return ""
                Return _Node.GetAttribute("class")
            End Get
        End Property

        Public ReadOnly Property Properties() As PropertyCollection
            Get
                If _Node Is Nothing Then Throw NotFound()
                Return _Properties
            End Get
        End Property

        Public ReadOnly Property Children() As IEnumerable
            Get
                Dim List As New ArrayList
                If _Path Is Nothing Then Throw NotFound()
                If _Node IsNot Nothing Then
                    For Each Key As XmlElement In _Node.SelectNodes("key")
                        List.Add(New DirectoryEntry("IIS://" & String.Join("/", _Path) & "/" & Key.GetAttribute("name")))
                    Next
                End If
                Return List
            End Get
        End Property

        ''' <summary>Writes the properties set or changed through this entry to its key; one left
        ''' empty is removed from the key, which then inherits it again.</summary>
        Public Sub CommitChanges()
            If _Node Is Nothing Then Throw NotFound()
            Dim Doc As XmlDocument = Load()
            Dim Node As XmlElement = FindKey(Doc)
            For Each Name As String In _Properties.Names
                If Not _Properties(Name).Changed Then Continue For
                For Each Old As XmlElement In Node.SelectNodes("property")
                    If String.Equals(Old.GetAttribute("name"), Name, StringComparison.OrdinalIgnoreCase) Then Node.RemoveChild(Old)
                Next
                If _Properties(Name).Count = 0 Then Continue For
                Dim Prop As XmlElement = Doc.CreateElement("property")
                Prop.SetAttribute("name", Name)
                For Each Value As Object In _Properties(Name)
                    Prop.AppendChild(Doc.CreateElement("value")).InnerText = CStr(Value)
                Next
                Node.AppendChild(Prop)
            Next
            Doc.Save(File)
        End Sub
    End Class

    Public Class PropertyCollection
        Private ReadOnly Items As New Collections.Specialized.ListDictionary(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Name As String) As PropertyValueCollection
            Get
                If Not Items.Contains(Name) Then Items(Name) = New PropertyValueCollection
                Return Items(Name)
            End Get
        End Property

        Public Function Contains(ByVal Name As String) As Boolean
            Return Items.Contains(Name) AndAlso Item(Name).Count > 0
        End Function

        Friend ReadOnly Property Names() As ICollection
            Get
                Return Items.Keys
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Implements IEnumerable
        Friend ReadOnly Values As New ArrayList
        Friend Changed As Boolean

        ''' <summary>Setting the index just past the end adds a value.</summary>
        Default Public Property Item(ByVal Index As Integer) As Object
            Get
                Return Values(Index)
            End Get
            Set(ByVal Value As Object)
                Changed = True
                If Index = Values.Count Then Values.Add(Value) Else Values(Index) = Value
            End Set
        End Property

        ''' <summary>One value alone, several as an array; an array set replaces them all.</summary>
        Public Property Value() As Object
            Get
                If Values.Count = 0 Then Return Nothing
                If Values.Count = 1 Then Return Values(0)
                Return Values.ToArray
            End Get
            Set(ByVal NewValue As Object)
                Changed = True
                Values.Clear()
                If TypeOf NewValue Is Array Then
                    Values.AddRange(DirectCast(NewValue, Array))
                ElseIf NewValue IsNot Nothing Then
                    Values.Add(NewValue)
                End If
            End Set
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Values.Count
            End Get
        End Property

        Public Function Add(ByVal Value As Object) As Integer
            Changed = True
            Return Values.Add(Value)
        End Function

        Public Sub Remove(ByVal Value As Object)
            Changed = True
            Values.Remove(Value)
        End Sub

        Public Sub Clear()
            Changed = True
            Values.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Values.ToArray.GetEnumerator
        End Function
    End Class

End Namespace
