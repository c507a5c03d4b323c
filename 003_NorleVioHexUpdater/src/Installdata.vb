Imports Microsoft.Win32

''' <summary>
''' Where the install and the control panel are, from the registry values that the update keeps
''' (HelmTools\Products "Hex") and the panel's own (SystemSettings "InstalLocation").
''' </summary>
Module Installdata

    Public Function getdata(ByVal Name As String) As String
        Dim Value As Object = Nothing
        Select Case Name
            Case "path"
                Value = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PW New Media\HelmTools\Products", "Hex", "")
            Case "HelmPath"
                Value = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WebHostAutomation\Helm\SystemSettings", "InstalLocation", "")
        End Select
        Dim Folder As String = CStr(If(Value, ""))
        If Not Folder.EndsWith("\") AndAlso Not Folder.EndsWith("/") Then Folder &= "\"
        Return Folder
    End Function

    Public ReadOnly Property Intergrators() As Intergrators
        Get
            Return New Intergrators
        End Get
    End Property

    ''' <summary>The panel files of the install: every file under its resources folder, relative to it.</summary>
    Public ReadOnly Property Locs() As String()
        Get
            Dim Resources As String = getdata("path") & "resources\"
            Dim Files As New List(Of String)
            For Each Item As String In System.IO.Directory.GetFiles(Resources, "*", System.IO.SearchOption.AllDirectories)
                Files.Add(Item.Substring(Resources.Length))
            Next
            Return Files.ToArray
        End Get
    End Property

End Module
