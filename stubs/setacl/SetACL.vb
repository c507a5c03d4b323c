' Stand-in for the interop types of the SetACL tool (setacl_int), which sets Windows ACLs.
' Windows ACLs do not exist on this machine: only the members that hex.dll calls, and Run keeps
' a record of each object and action it was asked to apply instead of changing any permission.
Public Interface SetACL
    Function SetObject(ByVal ObjectPath As String, ByVal ObjectType As Integer) As Integer
    Function SetAction(ByVal Action As Integer) As Integer
    Function SetObjectFlags(ByVal Flags1 As Integer, ByVal Flags2 As Integer, ByVal Flag3 As Boolean, ByVal Flag4 As Boolean) As Integer
    Function Run() As Integer
End Interface

Public Class SetACLClass
    Implements SetACL

    ''' <summary>"path|action" for each Run, in order.</summary>
    Public Shared ReadOnly Runs As New ArrayList
    Private _Object As String
    Private _Action As Integer

    Public Function SetObject(ByVal ObjectPath As String, ByVal ObjectType As Integer) As Integer Implements SetACL.SetObject
        _Object = ObjectPath
        Return 0
    End Function

    Public Function SetAction(ByVal Action As Integer) As Integer Implements SetACL.SetAction
        _Action = Action
        Return 0
    End Function

    Public Function SetObjectFlags(ByVal Flags1 As Integer, ByVal Flags2 As Integer, ByVal Flag3 As Boolean, ByVal Flag4 As Boolean) As Integer Implements SetACL.SetObjectFlags
        Return 0
    End Function

    Public Function Run() As Integer Implements SetACL.Run
        SyncLock Runs
            Runs.Add(_Object & "|" & _Action)
        End SyncLock
        Return 0
    End Function
End Class
