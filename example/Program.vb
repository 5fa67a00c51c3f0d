''' <summary>
''' Builds one typed payment-order cheque table in memory, adds two rows for the same order, looks
''' up the second row by Id, prints its nullness and the row count, and then writes the whole
''' dataset as XML to the console.
''' </summary>
Module Program
    Sub Main()
        Dim ds As New OrdenPagoChequesDataSet()
        Dim orden As Guid = Guid.NewGuid()
        ' The positional overload fills all nine columns in column order, so this row has no null
        ' values.
        ds.OrdenPagoCheques.AddOrdenPagoChequesRow(
            Guid.NewGuid(), orden, Guid.NewGuid(), 1, Date.Now, Guid.NewGuid(), Date.Now, Guid.NewGuid(), 1)

        ' Only the three required columns are set before adding, so the printed null check shows
        ' True and the count shows 2.
        Dim segundo As OrdenPagoChequesDataSet.OrdenPagoChequesRow = ds.OrdenPagoCheques.NewOrdenPagoChequesRow()
        segundo.Id = Guid.NewGuid()
        segundo.OrdenPagoId = orden
        segundo.ChequeTerceroId = Guid.NewGuid()
        ds.OrdenPagoCheques.AddOrdenPagoChequesRow(segundo)

        Dim hallado As OrdenPagoChequesDataSet.OrdenPagoChequesRow = ds.OrdenPagoCheques.FindById(segundo.Id)
        Console.WriteLine("Cheque {0} of payment order {1}: SucursalAltaId is null = {2}; {3} cheques in the order",
                          hallado.ChequeTerceroId, hallado.OrdenPagoId, hallado.IsSucursalAltaIdNull(), ds.OrdenPagoCheques.Count)
        ds.WriteXml(Console.Out)
        Console.WriteLine()
    End Sub
End Module
