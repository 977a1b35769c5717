Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports Row = telmevik.Data.EstadosCompraDataSet.EstadosCompraRow

''' <summary>
''' Exercises the typed EstadosCompraDataSet and its EstadosCompra table. The tests cover column
''' types, key and null rules, lookup by Id, typed row events, and round trips through
''' WriteXml/ReadXml, schema providers, XmlSerializer, BinaryFormatter, Clone and Copy. Each test
''' builds fresh data through the Llenar overloads, which add one fully populated state and one with
''' only Id and Nombre. Every round trip is then judged by the same AssertCompleto and AssertEstados
''' checks. Operador and Modificador are the only shared state, and they are read-only, so written
''' and expected values always match.
''' </summary>
Public Class EstadosCompraDataSetTests

    ''' <summary>
    ''' These are fixed rather than made with Guid.NewGuid so that AssertCompleto can compare the
    ''' value Llenar wrote with the one read back.
    ''' </summary>
    Private Shared ReadOnly Operador As New Guid("6f1c2d3e-4a5b-4c6d-8e7f-901234567890")
    Private Shared ReadOnly Modificador As New Guid("0a1b2c3d-4e5f-4a6b-8c7d-8e9f00112233")

    ' One state with every field set (Id 1) and one with only Id and Nombre (Id 2).
    Private Shared Function Llenar() As EstadosCompraDataSet
        Dim ds As New EstadosCompraDataSet()
        Llenar(ds.EstadosCompra)
        Return ds
    End Function

    ''' <summary>
    ''' Takes the table rather than a dataset so the standalone-table test can fill a table that has
    ''' no parent dataset.
    ''' </summary>
    Private Shared Sub Llenar(tabla As EstadosCompraDataSet.EstadosCompraDataTable)
        ' The dates carry hour, minute and second, so a round trip that lost the time part would
        ' fail AssertCompleto.
        tabla.AddEstadosCompraRow(1, "Pendiente", "PEN", "Espera aprobación", 3,
            New Date(2026, 12, 1, 8, 30, 0), Operador, 10, New Date(2026, 12, 2, 17, 45, 5), Modificador, 11)
        ' NewEstadosCompraRow gives a detached row, and only Id and Nombre are set before adding
        ' it, so every other column of row 2 stays null.
        Dim fila As Row = tabla.NewEstadosCompraRow()
        fila.Id = 2
        fila.Nombre = "Recibida"
        tabla.AddEstadosCompraRow(fila)
    End Sub

    Private Shared Sub AssertCompleto(fila As Row)
        Assert.Equal("Pendiente", fila.Nombre)
        Assert.Equal("PEN", fila.Abreviatura)
        Assert.Equal("Espera aprobación", fila.Decripcion)
        Assert.Equal(3, fila.Prioridad)
        Assert.Equal(New Date(2026, 12, 1, 8, 30, 0), fila.FechaAlta)
        Assert.Equal(Operador, fila.OperadorAltaId)
        Assert.Equal(10, fila.SucursalAltaId)
        Assert.Equal(New Date(2026, 12, 2, 17, 45, 5), fila.FechaModificacion)
        Assert.Equal(Modificador, fila.OperadorModificacionId)
        Assert.Equal(11, fila.SucursalModificacionId)
    End Sub

    ''' <summary>
    ''' Rows are looked up by key, not position, so the result does not depend on the order a
    ''' serializer restores them in; the count of 2 catches duplicated rows.
    ''' </summary>
    Private Shared Sub AssertEstados(tabla As EstadosCompraDataSet.EstadosCompraDataTable)
        Assert.Equal(2, tabla.Count)
        AssertCompleto(tabla.FindById(1))
        Assert.Equal("Recibida", tabla.FindById(2).Nombre)
        Assert.True(tabla.FindById(2).IsAbreviaturaNull())
    End Sub

    ''' <summary>
    ''' Serializes into an in-memory string and deserializes with the same serializer, so the
    ''' returned T is a new instance whose contents come only from the XML text.
    ''' </summary>
    Private Shared Function PorXmlSerializer(Of T)(valor As T) As T
        Dim serializador As New XmlSerializer(GetType(T))
        Dim texto As New StringWriter()
        serializador.Serialize(texto, valor)
        Return CType(serializador.Deserialize(New StringReader(texto.ToString())), T)
    End Function

    <Fact>
    Public Sub FillsTheTypedTable()
        Dim ds As EstadosCompraDataSet = Llenar()
        ' The typed property must return the very table held in Tables, not a separate instance.
        Assert.Same(ds.Tables("EstadosCompra"), ds.EstadosCompra)
        ' 11 is Id plus the ten values passed after it to AddEstadosCompraRow.
        Assert.Equal(11, ds.EstadosCompra.Columns.Count)
        Assert.Equal(GetType(Guid), ds.EstadosCompra.OperadorAltaIdColumn.DataType)
        Assert.Equal(GetType(Date), ds.EstadosCompra.FechaModificacionColumn.DataType)
        Assert.Equal(2, ds.EstadosCompra.Count)
        ' Index 0 is the first row Llenar added, so positional access follows insertion order.
        AssertCompleto(ds.EstadosCompra(0))
        Assert.Equal("Recibida", ds.EstadosCompra(1).Nombre)
        Dim ids As New List(Of Integer)
        For Each fila As Row In ds.EstadosCompra
            ids.Add(fila.Id)
        Next
        Assert.Equal({1, 2}, ids)
    End Sub

    <Fact>
    Public Sub TableRefusesDuplicateIdAndMissingNombre()
        Dim ds As EstadosCompraDataSet = Llenar()
        Dim repetida As Row = ds.EstadosCompra.NewEstadosCompraRow()
        repetida.Id = 1
        repetida.Nombre = "Otra"
        ' Id 1 already exists and Nombre is set, so the only cause of the ConstraintException is
        ' the primary key.
        Assert.Throws(Of ConstraintException)(Sub() ds.EstadosCompra.AddEstadosCompraRow(repetida))
        Dim sinNombre As Row = ds.EstadosCompra.NewEstadosCompraRow()
        sinNombre.Id = 3
        ' Id 3 is unused, so this failure comes only from Nombre being left null.
        Assert.Throws(Of NoNullAllowedException)(Sub() ds.EstadosCompra.AddEstadosCompraRow(sinNombre))
        ' Neither failed add may leave a row behind.
        Assert.Equal(2, ds.EstadosCompra.Count)
    End Sub

    <Fact>
    Public Sub FindsAndRemovesById()
        Dim ds As EstadosCompraDataSet = Llenar()
        ' A missing key yields Nothing rather than an exception.
        Assert.Null(ds.EstadosCompra.FindById(99))
        Dim fila As Row = ds.EstadosCompra.FindById(2)
        Assert.Equal("Recibida", fila.Nombre)
        ds.EstadosCompra.RemoveEstadosCompraRow(fila)
        Assert.Null(ds.EstadosCompra.FindById(2))
        Assert.Equal(1, ds.EstadosCompra.Count)
    End Sub

    <Fact>
    Public Sub OptionalFieldsAreNullableAndReadingNullNamesTheColumn()
        Dim ds As EstadosCompraDataSet = Llenar()
        Dim llena As Row = ds.EstadosCompra.FindById(1)
        Dim vacia As Row = ds.EstadosCompra.FindById(2)
        ' These are all the columns except Id and Nombre; CallByName reaches each one's generated
        ' property and its Is…Null and Set…Null methods by name.
        For Each campo As String In {"Abreviatura", "Decripcion", "Prioridad", "FechaAlta", "OperadorAltaId",
                                     "SucursalAltaId", "FechaModificacion", "OperadorModificacionId", "SucursalModificacionId"}
            Assert.True(CBool(CallByName(vacia, "Is" & campo & "Null", CallType.Method)), campo)
            ' Reading a null column through the typed property throws StrongTypingException, and
            ' the message must quote the column name.
            Dim ex = Assert.Throws(Of StrongTypingException)(Function() CallByName(vacia, campo, CallType.Get))
            Assert.Contains($"'{campo}'", ex.Message)
            Assert.False(CBool(CallByName(llena, "Is" & campo & "Null", CallType.Method)), campo)
            ' Clearing a set value, so by the end of the loop row 1 has every optional column null
            ' as well.
            CallByName(llena, "Set" & campo & "Null", CallType.Method)
            Assert.True(CBool(CallByName(llena, "Is" & campo & "Null", CallType.Method)), campo)
        Next
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim ds As New EstadosCompraDataSet()
        Dim vistos As New List(Of String)
        AddHandler ds.EstadosCompra.EstadosCompraRowChanging, Sub(s, e) vistos.Add($"Changing {e.Action} {e.Row.Id}")
        AddHandler ds.EstadosCompra.EstadosCompraRowChanged, Sub(s, e) vistos.Add($"Changed {e.Action} {e.Row.Id}")
        AddHandler ds.EstadosCompra.EstadosCompraRowDeleting, Sub(s, e) vistos.Add($"Deleting {e.Action} {e.Row.Id}")
        ' By the Deleted event the row has no current version, so the Id is read from the Original
        ' version that AcceptChanges created.
        AddHandler ds.EstadosCompra.EstadosCompraRowDeleted, Sub(s, e) vistos.Add($"Deleted {e.Action} {e.Row("Id", DataRowVersion.Original)}")
        Dim fila As Row = ds.EstadosCompra.AddEstadosCompraRow(7, "Anulada", Nothing, Nothing, 1, Date.Today, Guid.Empty, 1, Date.Today, Guid.Empty, 1)
        ' AcceptChanges raises a Commit Changing/Changed pair and gives the row an Original
        ' version, so the Delete that follows marks it Deleted and fires the delete events.
        fila.AcceptChanges()
        fila.Delete()
        ' For each action, the …ing event must arrive before the …ed event.
        Assert.Equal({"Changing Add 7", "Changed Add 7", "Changing Commit 7", "Changed Commit 7",
                      "Deleting Delete 7", "Deleted Delete 7"}, vistos)
    End Sub

    <Fact>
    Public Sub WriteXmlWithSchemaThenReadXmlKeepsTypedValues()
        Dim flujo As New MemoryStream()
        ' WriteSchema puts the schema ahead of the data, so ReadXml restores Guid and Date column
        ' types instead of reading them as text.
        Llenar().WriteXml(flujo, XmlWriteMode.WriteSchema)
        ' Rewinds so that ReadXml starts at the first byte written.
        flujo.Position = 0
        Dim leido As New EstadosCompraDataSet()
        leido.ReadXml(flujo)
        AssertEstados(leido.EstadosCompra)
    End Sub

    <Fact>
    Public Sub TypedSchemaProvidersAddTheDataSetSchemaOnce()
        Dim xs As New XmlSchemaSet()
        EstadosCompraDataSet.GetTypedDataSetSchema(xs)
        ' Single fails if the dataset's namespace holds zero schemas or more than one.
        Dim esquema As XmlSchema = xs.Schemas(New EstadosCompraDataSet().Namespace).Cast(Of XmlSchema)().Single()
        ' Given the same set, the table's provider must not add a second schema, so the count
        ' stays at 1.
        EstadosCompraDataSet.EstadosCompraDataTable.GetTypedTableSchema(xs)
        Assert.Equal(1, xs.Count)
        Dim texto As New StringWriter()
        esquema.Write(texto)
        Dim leido As New DataSet()
        ' Loading only the schema text into a plain DataSet shows that the schema by itself
        ' describes all 11 columns and their types.
        leido.ReadXmlSchema(New StringReader(texto.ToString()))
        Assert.Equal(11, leido.Tables("EstadosCompra").Columns.Count)
        Assert.Equal(GetType(Guid), leido.Tables("EstadosCompra").Columns("OperadorModificacionId").DataType)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub XmlSerializerRoundTripsTheDataSet(modo As SchemaSerializationMode)
        Dim ds As EstadosCompraDataSet = Llenar()
        ' Both modes must restore the same rows; ExcludeSchema covers reading the data without an
        ' embedded schema.
        ds.SchemaSerializationMode = modo
        AssertEstados(PorXmlSerializer(ds).EstadosCompra)
    End Sub

    <Fact>
    Public Sub XmlSerializerRoundTripsAStandaloneTable()
        ' Created without a dataset, so XmlSerializer works on the table alone.
        Dim tabla As New EstadosCompraDataSet.EstadosCompraDataTable()
        Llenar(tabla)
        AssertEstados(PorXmlSerializer(tabla))
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub BinaryFormatterRoundTripsTheDataSet(modo As SchemaSerializationMode)
        Dim ds As EstadosCompraDataSet = Llenar()
        ds.SchemaSerializationMode = modo
        Dim flujo As New MemoryStream()
#Disable Warning SYSLIB0011
        Dim formateador As New BinaryFormatter()
        formateador.Serialize(flujo, ds)
        flujo.Position = 0
        Dim leido = CType(formateador.Deserialize(flujo), EstadosCompraDataSet)
#Enable Warning SYSLIB0011
        AssertEstados(leido.EstadosCompra)
    End Sub

    <Fact>
    Public Sub CloneCopyAndRemovingTheTable()
        Dim ds As EstadosCompraDataSet = Llenar()
        ' Clone copies structure only, so the typed table exists but is empty.
        Dim clon = Assert.IsType(Of EstadosCompraDataSet)(ds.Clone())
        Assert.NotNull(clon.EstadosCompra)
        Assert.Equal(0, clon.EstadosCompra.Count)
        ' Copy keeps both structure and rows.
        Dim copia = Assert.IsType(Of EstadosCompraDataSet)(ds.Copy())
        AssertEstados(copia.EstadosCompra)
        Assert.IsType(Of EstadosCompraDataSet.EstadosCompraDataTable)(ds.EstadosCompra.Clone())
        ' Once the table leaves Tables, the typed property must return Nothing rather than the
        ' removed table.
        ds.Tables.Remove(ds.EstadosCompra)
        Assert.Null(ds.EstadosCompra)
    End Sub
End Class
