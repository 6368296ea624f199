' Application exception that captures the running assembly's name when it is created and can write
' its message to the application log.
Option Explicit On

Public Class clsCustomExceptions
    Inherits System.ApplicationException
    Private appSourceValue As String

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
        appSourceValue = My.Application.Info.AssemblyName
    End Sub

    Friend Sub LogError()
        ' Only the message text is written, not AppSource.
        My.Application.Log.WriteEntry(Message)
    End Sub

    Public Overridable ReadOnly Property AppSource() As String
        Get
            Return appSourceValue
        End Get
    End Property
End Class
