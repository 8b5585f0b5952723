''' <summary>
''' Carries the outcome of an order action: a success flag, whether the order was already accepted,
''' a new status and a message. Succeeded and Failed are the factories. Failed leaves
''' IsAlreadyAccepted False and NewStatus empty. Both strings default to empty rather than Nothing.
''' </summary>
Public NotInheritable Class OrderActionResult
    Public Property IsSuccess As Boolean
    Public Property IsAlreadyAccepted As Boolean
    Public Property NewStatus As String = ""
    Public Property Message As String = ""

    Public Shared Function Succeeded(
        message As String,
        Optional alreadyAccepted As Boolean = False,
        Optional newStatus As String = ""
    ) As OrderActionResult
        Return New OrderActionResult() With {
            .IsSuccess = True,
            .IsAlreadyAccepted = alreadyAccepted,
            .NewStatus = newStatus,
            .Message = message
        }
    End Function

    Public Shared Function Failed(message As String) As OrderActionResult
        Return New OrderActionResult() With {
            .IsSuccess = False,
            .Message = message
        }
    End Function
End Class
