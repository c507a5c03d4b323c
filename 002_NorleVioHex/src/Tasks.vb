' Loads the task rows of one domain into a queue and hands them to COM callers one at a time, as a
' forward-only cursor. GetTasks must run first, since it creates the queue that Count and MoveNext
' read, and each call replaces the previous queue. MoveNext dequeues the next task into
' CurrentItem, and Title, Id and Enabled read that current task.
Imports System.Data.SqlClient

<ComClass("F620D16B-0DD8-4bd5-9597-C7E30EFE9071")> _
Public Class Tasks
    Inherits HexObj

    Dim TaskList As Queue
    Dim CurrentItem As Task

    Sub New()
        MyBase.New(False)
    End Sub

    Public Shadows Sub Close()
        MyBase.Close()
    End Sub

    Public Function Count() As Integer
        Return TaskList.Count
    End Function

    ''' <summary>
    ''' Returns -1 (VB True) when a task was dequeued and 0 when the queue is empty; in the empty
    ''' case CurrentItem keeps the previous task.
    ''' </summary>
    Public Function MoveNext() As Integer
        If TaskList.Count = 0 Then
            Return 0
        Else
            CurrentItem = TaskList.Dequeue()
            Return -1
        End If
    End Function

    Public Function Title() As String
        Return CurrentItem.Title
    End Function

    Public Function Id() As String
        Return CurrentItem.Id
    End Function

    ''' <summary>
    ''' T_Enabled is held as an Integer, so any nonzero value reads as True here.
    ''' </summary>
    Public Function Enabled() As Boolean
        Return CurrentItem.Enabled
    End Function

    Private Class Task
        Private _Id As Integer
        Private _Title As String
        Private _Enabled As Integer

        ''' <summary>
        ''' Copies T_Title, T_ID and T_Enabled from the reader's current row, so the object must be
        ''' built while that row is current.
        ''' </summary>
        Public Sub New(ByVal Reader As SqlDataReader)
            _Title = Reader("T_Title")
            _Id = Reader("T_ID")
            _Enabled = Reader("T_Enabled")
        End Sub

        Public ReadOnly Property Title
            Get
                Return _Title
            End Get
        End Property

        Public ReadOnly Property Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Enabled
            Get
                Return _Enabled
            End Get
        End Property

    End Class

    Public Function GetTasks(ByVal DomainId As Integer) As Boolean
        Try
            TaskList = New Queue
            Dim SC As SqlCommand = Connection.CreateCommand
            ' On any error the failure is logged and False is returned. The queue then holds
            ' whatever tasks were read before the error.
            SC.CommandText = "SELECT * FROM Hex_Tasks WHERE T_DomainId = " & DomainId
            Dim SR As SqlDataReader = SC.ExecuteReader
            Do While SR.Read
                TaskList.Enqueue(New Task(SR))
            Loop
            SR.Close()
            Return True
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

End Class
