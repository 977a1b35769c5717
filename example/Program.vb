' Fills an EstadosCompraDataSet, writes it with its schema to the file named on the
' command line, reads that file back into a new dataset and prints each state.
Module Program
    Sub Main(args As String())
        Dim archivo As String = args(0)
        Dim estados As New EstadosCompraDataSet()
        estados.EstadosCompra.AddEstadosCompraRow(1, "Pendiente", "PEN", "Compra a la espera de aprobación", 1,
            New Date(2026, 12, 1), Guid.NewGuid(), 10, New Date(2026, 12, 2), Guid.NewGuid(), 11)
        Dim recibida As EstadosCompraDataSet.EstadosCompraRow = estados.EstadosCompra.NewEstadosCompraRow()
        recibida.Id = 2
        recibida.Nombre = "Recibida"
        estados.EstadosCompra.AddEstadosCompraRow(recibida)
        estados.WriteXml(archivo, XmlWriteMode.WriteSchema)

        Dim leidos As New EstadosCompraDataSet()
        leidos.ReadXml(archivo)
        For Each id As Integer In {1, 2}
            Dim estado As EstadosCompraDataSet.EstadosCompraRow = leidos.EstadosCompra.FindById(id)
            Dim abreviatura As String = If(estado.IsAbreviaturaNull(), "(sin abreviatura)", estado.Abreviatura)
            Console.WriteLine($"{estado.Id}: {estado.Nombre} - {abreviatura}")
        Next
    End Sub
End Module
