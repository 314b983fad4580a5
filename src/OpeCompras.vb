Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports ComprasPOST

Namespace Global.SierraApiPdv
    ''' <summary>
    ''' Reads the purchase documents (OpeDoc) of a day and their lines (OpeMov) from the operations
    ''' database of mStrBDOpeConn, from the consecutive after lastCon of ReadLastRun on.
    ''' </summary>
    Public Class OpeCompras

        ''' <summary>
        ''' dia is "today" or a date. The result is a PdvOrders_Structures.ComprasInternal as JSON:
        ''' status "200" when the database was read, else "500" with the reason in msg. It does not
        ''' throw.
        ''' </summary>
        Public Function GenerateCompras(ByVal dia As String) As String
            Dim result As New PdvOrders_Structures.ComprasInternal
            Dim lastRun As PdvOrders_Structures.lastRun_Data = ReadLastRun()
            Try
                ' Only the day is kept: a dia with a time part still reads from that day's
                ' midnight, and text that CDate cannot parse throws and ends as status 500.
                Dim desde As Date = If(dia = "today", Date.Today, CDate(dia).Date)
                ' New tables are made on every call because SqlDataAdapter.Fill appends to any
                ' rows a table already has.
                dtOpeDoc = New DataTable
                dtOpeMov = New DataTable
                Using conn As New SqlConnection(mStrBDOpeConn)
                    conn.Open()
                    ' These are the documents of one day, from desde up to but not including the
                    ' next midnight, newer than lastCon, in consecutive order.
                    FillTable(conn, "SELECT Consecutivo, Folio, Fecha, SubTotal, Iva, Total FROM OpeDoc " &
                                    "WHERE Fecha >= @desde AND Fecha < @hasta AND Consecutivo > @lastCon ORDER BY Consecutivo;",
                              desde, lastRun.lastCon, dtOpeDoc)
                    ' Lines are selected through the join with the same filters as the documents,
                    ' so only lines of this day's new documents come back.
                    FillTable(conn, "SELECT m.Consecutivo, m.Articulo, m.Descripcion, m.Cantidad, m.Costo, m.Importe " &
                                    "FROM OpeMov m INNER JOIN OpeDoc d ON d.Consecutivo = m.Consecutivo " &
                                    "WHERE d.Fecha >= @desde AND d.Fecha < @hasta AND d.Consecutivo > @lastCon;",
                              desde, lastRun.lastCon, dtOpeMov)
                End Using
                Trim_Datatable(dtOpeDoc)
                Trim_Datatable(dtOpeMov)

                result.comprasResponse.sucursal = mStrEstablecimiento
                ' compraData is a class, so lines added later through this map land in the objects
                ' already in the result list.
                Dim compras As New Dictionary(Of DataRow, PdvOrders_Structures.compraData)
                For Each doc As DataRow In dtOpeDoc.Rows
                    Dim compra As New PdvOrders_Structures.compraData With {
                        .consecutivo = doc("Consecutivo"),
                        .folio = doc("Folio"),
                        .fecha = CDate(doc("Fecha")).ToString("yyyy-MM-dd HH:mm:ss"),
                        .subtotal = doc("SubTotal"),
                        .iva = doc("Iva"),
                        .total = doc("Total")
                    }
                    compras(doc) = compra
                    result.comprasResponse.compras.Add(compra)
                    result.facturas.Add(New PdvOrders_Structures.facturaData With {
                        .folio = compra.folio, .fecha = compra.fecha, .subtotal = compra.subtotal, .iva = compra.iva, .total = compra.total})
                    ' lastCon ends at the highest consecutive read; with no new documents it stays
                    ' as ReadLastRun gave it.
                    lastRun.lastCon = Math.Max(lastRun.lastCon, compra.consecutivo)
                Next

                ' Column 0 is Consecutivo, the first column in the SELECT, and each line finds its
                ' document by that value as text.
                Dim docs As Dictionary(Of String, DataRow) = BuildIndex(dtOpeDoc, 0)
                For Each mov As DataRow In dtOpeMov.Rows
                    ' A line whose consecutive is not in the index throws KeyNotFoundException,
                    ' which the Catch reports as status 500.
                    compras(docs(mov("Consecutivo").ToString)).lineas.Add(New PdvOrders_Structures.lineaData With {
                        .articulo = mov("Articulo"),
                        .descripcion = mov("Descripcion"),
                        .cantidad = mov("Cantidad"),
                        .costo = mov("Costo"),
                        .importe = mov("Importe")
                    })
                Next

                ' This counts documents, not lines, and only those of this call; it is zero when
                ' nothing new was found.
                lastRun.lastCount = dtOpeDoc.Rows.Count
                lastRun.lastDate = Date.Now
                result.lastRun = lastRun
                result.status = "200"
            Catch ex As Exception
                ' The partial result is dropped: the new object has empty lists and a default
                ' lastRun with lastCon 0, not the lastRun read above.
                result = New PdvOrders_Structures.ComprasInternal With {.status = "500", .msg = ex.Message}
                WriteActivityLog("GenerateCompras - " & ex.Message, 2)
            End Try
            Return JsonConvert.SerializeObject(result)
        End Function

        Private Sub FillTable(ByVal conn As SqlConnection, ByVal query As String, ByVal desde As Date, ByVal lastCon As Integer, ByVal table As DataTable)
            Using cmd As New SqlCommand(query, conn)
                cmd.Parameters.Add("@desde", SqlDbType.DateTime).Value = desde
                cmd.Parameters.Add("@hasta", SqlDbType.DateTime).Value = desde.AddDays(1)
                cmd.Parameters.Add("@lastCon", SqlDbType.Int).Value = lastCon
                Using adapter As New SqlDataAdapter(cmd)
                    ' The connection is already open, so Fill leaves it open for the second query;
                    ' each table gets its columns from its own first Fill.
                    adapter.Fill(table)
                End Using
            End Using
        End Sub

    End Class
End Namespace
