''' <summary>
''' The ordered objects of the sequence and what they are; SaveToFile writes the type and the order
''' as IDs, kept in _OrderList until ProcessReferencesAfterLoad rebuilds _Order.
''' </summary>
Partial Public Class VeltaNoSequence

    Private _Type As Types
    Private _Order As New VeltaNoDictionary
    Private _OrderList As List(Of String)

End Class
