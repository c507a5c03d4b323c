' Defines the disk-space service contracts: every service reports usage through GetUse and exposes
' a Title and an AutoDetect flag. The mail and database variants add the settings that
' DiskSpaceServiceSet writes into its XML.
Namespace NorleVio.HEX.DiskSpace

Public Interface iDiskSpace
    Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As System.Data.SqlClient.SqlCommand, ByVal BreakdownType As Integer) As Decimal
    ReadOnly Property Title() As String
    ReadOnly Property AutoDetect() As Boolean
End Interface

''' <summary>
''' Database services expose their host, port and credentials, and SetConfig sets all of them plus
''' AutoDetect in one call.
''' </summary>
Public Interface iDiskSpaceDatabase
    Inherits iDiskSpace

    ReadOnly Property ServerHost() As String
    ReadOnly Property ServerPort() As String
    ReadOnly Property AuthName() As String
    ReadOnly Property AuthPassword() As String

    Sub SetConfig(ByVal AutoDetect As Boolean, ByVal ServerHost As String, ByVal ServerPort As String, ByVal AuthName As String, ByVal AuthPassword As String)
End Interface

Public Interface iDiskSpaceDatabaseFile
    Inherits iDiskSpace

    ''' <summary>
    ''' Unlike the other variants, this SetConfig takes no settings.
    ''' </summary>
    Sub SetConfig()
End Interface

Public Interface iDiskSpaceMail
    Inherits iDiskSpace

    ''' <summary>
    ''' Five fixed locations, written in order as accesspath through accesspath5.
    ''' </summary>
    ReadOnly Property Location1() As String
    ReadOnly Property Location2() As String
    ReadOnly Property Location3() As String
    ReadOnly Property Location4() As String
    ReadOnly Property Location5() As String

    Sub SetConfig(ByVal Autodetect As Boolean, ByVal Location1 As String, ByVal Location2 As String, ByVal Location3 As String, ByVal Location4 As String, ByVal Location5 As String)
End Interface
End Namespace
