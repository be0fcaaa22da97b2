''' <summary>
''' Defines the order kinds and maps each one to a fixed display label through a Select Case lookup.
''' </summary>
Public Enum OrderType As Integer
    SalesOrder = 0
    PurchaseOrder = 1
    ReceiveOrder = 2
    StockOrder = 3
End Enum

Public Class Functions
    Public Shared Function GetOrderTypeName(ByVal orderType As OrderType) As String
        Select Case orderType
            Case OrderType.PurchaseOrder : Return "Bestilling"
            Case OrderType.ReceiveOrder : Return "Varemottak"
            Case OrderType.SalesOrder : Return "Salgsordre"
            Case OrderType.StockOrder : Return "Telling"
            ' Integer values outside the four named members fall here and get a placeholder label.
            Case Else : Return "* Unknown * "
        End Select
    End Function
End Class
