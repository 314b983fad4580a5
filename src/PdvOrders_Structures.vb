''' <summary>
''' The data that OpeCompras.GenerateCompras returns as JSON and that SendFile reads back. Only
''' comprasResponse is posted; facturas and lastRun stay for the local SQLite record.
''' </summary>
Public Class PdvOrders_Structures

    Public Class ComprasInternal
        Public status As String
        Public msg As String
        Public comprasResponse As New comprasData
        Public facturas As New List(Of facturaData)
        Public lastRun As New lastRun_Data
    End Class

    Public Class comprasData
        Public sucursal As String
        Public compras As New List(Of compraData)
    End Class

    Public Class compraData
        Public consecutivo As Integer
        Public folio As String
        Public fecha As String
        Public subtotal As Decimal
        Public iva As Decimal
        Public total As Decimal
        Public lineas As New List(Of lineaData)
    End Class

    Public Class lineaData
        Public articulo As String
        Public descripcion As String
        Public cantidad As Decimal
        Public costo As Decimal
        Public importe As Decimal
    End Class

    Public Class facturaData
        Public folio As String
        Public fecha As String
        Public subtotal As Decimal
        Public iva As Decimal
        Public total As Decimal
    End Class

    Public Class lastRun_Data
        Public lastCon As Integer
        Public lastDate As Date
        Public lastCount As Integer
    End Class

End Class
