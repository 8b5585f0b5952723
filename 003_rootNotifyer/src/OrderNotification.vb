''' <summary>
''' Holds data for orders, order lines, poll results and service messages, with read-only properties
''' that turn raw fields into display text. String properties start empty rather than Nothing. An
''' order's DisplayText joins its id, customer, total, note and StatusDisplay. ItemsDisplay stacks
''' each item's DisplayText, one per line. ServiceSystemMessage.DisplayMessage appends a repeat
''' count to the message.
''' </summary>
Public Class OrderNotification
    Public Property Id As String = ""
    Public Property Title As String = "BriroRio нарачка"
    Public Property Customer As String = ""
    Public Property Company As String = ""
    Public Property CompanyId As Integer
    Public Property CompanyDatabase As String = ""
    Public Property Address As String = ""
    Public Property Phone As String = ""
    Public Property Note As String = ""
    Public Property Items As New List(Of OrderItemNotification)
    Public Property Total As String = ""
    Public Property Status As String = ""
    Public Property ItemCount As Integer
    Public Property Username As String = ""
    Public Property CreatedAt As String = ""
    Public Property IsAutoAccepted As Boolean
    Public Property RawJson As String = ""

    Public ReadOnly Property StatusDisplay As String
        Get
            ' Auto-acceptance overrides whatever Status holds.
            If IsAutoAccepted Then Return "Автоматски прифатена"

            ' Status is trimmed and lower-cased before matching, so " Delivered " hits the
            ' delivered label. "accepted" and "preparing" share one label, and an unknown status
            ' comes back unchanged, with its original case and spaces.
            Select Case Status.Trim().ToLowerInvariant()
                Case "new" : Return "Нова – потребна реакција"
                Case "accepted", "preparing" : Return "Се подготвува"
                Case "delivery" : Return "Во достава"
                Case "ready" : Return "Подготвена"
                Case "delivered" : Return "Испорачана"
                Case "rejected" : Return "Одбиена"
                Case Else : Return Status
            End Select
        End Get
    End Property

    Public ReadOnly Property NotificationTitle As String
        Get
            If IsAutoAccepted Then Return "Нова нарачка – автоматски прифатена"
            Return "Нова BriroRio нарачка"
        End Get
    End Property

    Public ReadOnly Property ItemsDisplay As String
        Get
            ' An empty Items list yields an empty string.
            Return String.Join(Environment.NewLine, Items.Select(Function(item) item.DisplayText))
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            ' A blank id or note becomes Nothing so that its "#" or note prefix is not shown
            ' alone. The filter below drops these and any blank customer or total. E.g. Id "42",
            ' Customer "", Total "500", Note "" and Status "new" give "#42 · 500 · " followed by
            ' the new-status label.
            Dim parts = New String() {
                If(String.IsNullOrWhiteSpace(Id), Nothing, "#" & Id),
                Customer,
                Total,
                If(String.IsNullOrWhiteSpace(Note), Nothing, "Забелешка: " & Note),
                StatusDisplay
            }
            Return String.Join(" · ", parts.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))
        End Get
    End Property
End Class

Public Class OrderItemNotification
    Public Property Name As String = ""
    Public Property Quantity As String = ""
    Public Property Note As String = ""
    Public Property Price As String = ""
    Public Property IsLast As Boolean

    Public ReadOnly Property PriceDisplay As String
        Get
            ' A blank price shows as "-" instead of an empty cell.
            Return If(String.IsNullOrWhiteSpace(Price), "-", Price)
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            ' A blank quantity is shown as 1, and price and note are added only when set, e.g.
            ' Quantity "", Name "Pizza", Price "350" gives "1 × Pizza · 350".
            Dim result = $"{If(String.IsNullOrWhiteSpace(Quantity), "1", Quantity)} × {Name}"
            If Not String.IsNullOrWhiteSpace(Price) Then result &= $" · {Price}"
            If Not String.IsNullOrWhiteSpace(Note) Then result &= $" ({Note})"
            Return result
        End Get
    End Property
End Class

''' <summary>
''' All list properties start as empty lists, so callers can iterate them without a null check.
''' </summary>
Public Class PollResult
    Public Property UserCount As Integer
    Public Property IsFeedAvailable As Boolean
    Public Property IsFeedSynchronizing As Boolean
    Public Property FeedError As String = ""
    Public Property Users As New List(Of String)
    Public Property Orders As New List(Of OrderNotification)
    Public Property NewOrders As New List(Of OrderNotification)
    Public Property SystemMessages As New List(Of ServiceSystemMessage)
End Class

Public Class ServiceSystemMessage
    Public Property Id As String = ""
    ''' <summary>
    ''' The "Information" default makes NotificationManager show the bare title and the info icon.
    ''' </summary>
    Public Property Level As String = "Information"
    Public Property Code As String = ""
    Public Property Message As String = ""
    Public Property TechnicalDetails As String = ""
    Public Property OccurrenceCount As Integer = 1
    Public Property OccurredAt As DateTimeOffset

    Public ReadOnly Property DisplayMessage As String
        Get
            ' A count of 1 or less, including 0 or a negative value, shows the message alone; a
            ' count of 3 turns "Disk full" into "Disk full (x3)".
            If OccurrenceCount <= 1 Then Return Message
            Return $"{Message} (x{OccurrenceCount})"
        End Get
    End Property
End Class
