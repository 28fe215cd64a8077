''' <summary>
''' Plain data classes with only auto-implemented properties and no behaviour: a product record, a
''' command and a response that each pair a string with an untyped payload, a connected device
''' summary, and communication software details.
''' </summary>
Public Class EtDrukProduct
    Public Property code As String
    Public Property name As String
    ''' <summary>
    ''' Nullable, so an absent price stays Nothing instead of reading as zero.
    ''' </summary>
    Public Property selling_price As Decimal?
    Public Property purchase_price As Decimal?
    Public Property stock As Decimal?
    Public Property vat_rate As String
    Public Property unit As String
    Public Property group As String
    Public Property manufacturer As String
    Public Property conversion_factor As Decimal?
    Public Property conversion_unit As String
    ''' <summary>
    ''' Kept as text; nothing here parses it as a date.
    ''' </summary>
    Public Property last_store_update As String
    Public Property cku As String
    Public Property plu As String
    Public Property symbol As String
    Public Property index As String
    Public Property id As String
End Class

Public Class EtDrukCommand
    Public Property Command As String
    ''' <summary>
    ''' Typed Object and starting as Nothing, so readers must check for Nothing and cast before use.
    ''' </summary>
    Public Property Data() As Object = Nothing
End Class

Public Class EtDrukResponse
    Public Property Response As String = Nothing
    Public Property Data() As Object = Nothing
End Class

Public Class EtDrukConnectedDivice
    Public Property FriendlyName As String
    Public Property SerialNumber As String
    Public Property AppVersion As String
    Public Property DataBaseDate As String
    ''' <summary>
    ''' Non-nullable, so an unset count reads as 0.
    ''' </summary>
    Public Property ProductsCount As Integer
    Public Property DocumentsCount As Integer

End Class

Public Class EtDrukCommunicationSoftware
    Public Property Name As String
    Public Property Version As String
    Public Property ExternalSoftware As String
End Class
