' Stand-in for the ERP client's business-layer exception (Ice.BLException) and its messages.
Namespace Ice.Common
    Public Class BusinessObjectMessage
        Public Property Message As String
    End Class
End Namespace

Namespace Ice
    Public Class BLException
        Inherits Exception

        Public Property Title As String = "Business Layer Exception"
        Public Property Header As String = ""
        Public Property ExceptionType As String = "BLException"
        Public ReadOnly Property ExceptionMessageList As New List(Of Ice.Common.BusinessObjectMessage)

        Public Sub New(ByVal message As String)
            MyBase.New(message)
            ExceptionMessageList.Add(New Ice.Common.BusinessObjectMessage With {.Message = message})
        End Sub

        Public Function GetMessageText() As String
            Return String.Join(Environment.NewLine, ExceptionMessageList.Select(Function(m) m.Message))
        End Function

        Public Function GetFullText() As String
            Return Title & ": " & GetMessageText()
        End Function
    End Class
End Namespace
