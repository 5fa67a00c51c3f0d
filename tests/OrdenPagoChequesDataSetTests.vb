''' <summary>
''' These xUnit tests check the behaviour of a typed DataSet: required and unique columns, lookup
''' and removal by Id, null handling on optional columns, typed row events, XML, XmlSerializer and
''' BinaryFormatter round trips, schema export, and clone and copy. Each test builds its own
''' dataset. The tests share only the fixed Alta date and a few helpers: FullRow creates data,
''' AssertTypedColumns and AssertSameRows compare tables, and RoundTripInMode and BinaryRoundTrip
''' send a dataset through a serializer and back before comparing it.
''' </summary>
Public Class OrdenPagoChequesDataSetTests

    ''' <summary>
    ''' A fixed timestamp keeps row values deterministic, so they can be compared exactly after a
    ''' round trip.
    ''' </summary>
    Private Shared ReadOnly Alta As New Date(2026, 3, 1, 10, 30, 0)

    ''' <summary>
    ''' Fills every column in column order: SucursalAltaId 7, FechaAlta Alta, FechaModificacion Alta
    ''' plus one day, SucursalModificacionId 8, and new Guids elsewhere, so repeated calls in one
    ''' dataset get distinct Ids.
    ''' </summary>
    Private Shared Function FullRow(ds As OrdenPagoChequesDataSet) As OrdenPagoChequesDataSet.OrdenPagoChequesRow
        Return ds.OrdenPagoCheques.AddOrdenPagoChequesRow(Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), 7, Alta,
                                                          Guid.NewGuid(), Alta.AddDays(1), Guid.NewGuid(), 8)
    End Function

    Private Shared Sub AssertTypedColumns(table As OrdenPagoChequesDataSet.OrdenPagoChequesDataTable)
        ' Comparing the whole column collection as a sequence checks both that each typed property
        ' refers to the table's own column object and that the nine columns appear in exactly this
        ' order.
        Assert.Equal(table.Columns.Cast(Of DataColumn)(),
                     {table.IdColumn, table.OrdenPagoIdColumn, table.ChequeTerceroIdColumn, table.SucursalAltaIdColumn, table.FechaAltaColumn,
                      table.OperadorAltaIdColumn, table.FechaModificacionColumn, table.OperadorModificacionIdColumn, table.SucursalModificacionIdColumn})
    End Sub

    ''' <summary>
    ''' Rows in actual are matched by Id, not by position. If an Id is missing, FindById gives
    ''' Nothing and reading its ItemArray throws, which fails the test.
    ''' </summary>
    Private Shared Sub AssertSameRows(expected As OrdenPagoChequesDataSet, actual As OrdenPagoChequesDataSet)
        AssertTypedColumns(actual.OrdenPagoCheques)
        Assert.Equal(expected.OrdenPagoCheques.Count, actual.OrdenPagoCheques.Count)
        For Each row As OrdenPagoChequesDataSet.OrdenPagoChequesRow In expected.OrdenPagoCheques
            Dim copy As OrdenPagoChequesDataSet.OrdenPagoChequesRow = actual.OrdenPagoCheques.FindById(row.Id)
            ' ItemArray holds DBNull for null columns, so nullness must match as well as values.
            Assert.Equal(row.ItemArray, copy.ItemArray)
        Next
    End Sub

    <Fact>
    Public Sub RecordsChequesAndRefusesIncompleteOrDuplicateRows()
        Dim ds As New OrdenPagoChequesDataSet()
        Dim table As OrdenPagoChequesDataSet.OrdenPagoChequesDataTable = ds.OrdenPagoCheques
        Dim full As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(ds)
        ' A new row is detached until it is added. This one sets only the three columns that the
        ' later checks show to be required.
        Dim plain As OrdenPagoChequesDataSet.OrdenPagoChequesRow = table.NewOrdenPagoChequesRow()
        plain.Id = Guid.NewGuid()
        plain.OrdenPagoId = full.OrdenPagoId
        plain.ChequeTerceroId = Guid.NewGuid()
        table.AddOrdenPagoChequesRow(plain)

        ' Both the indexer and enumeration return rows in insertion order.
        Assert.Equal(2, table.Count)
        Assert.Same(full, table(0))
        Assert.Same(plain, table(1))
        Dim ids As New List(Of Guid)
        For Each row As OrdenPagoChequesDataSet.OrdenPagoChequesRow In table
            ids.Add(row.Id)
        Next
        Assert.Equal({full.Id, plain.Id}, ids)
        ' Alta plus one day differs from FechaAlta, so a swapped column would show up here.
        Assert.Equal(7, full.SucursalAltaId)
        Assert.Equal(Alta.AddDays(1), full.FechaModificacion)

        Dim noOrden As OrdenPagoChequesDataSet.OrdenPagoChequesRow = table.NewOrdenPagoChequesRow()
        noOrden.Id = Guid.NewGuid()
        noOrden.ChequeTerceroId = Guid.NewGuid()
        ' Leaving OrdenPagoId or ChequeTerceroId unset must fail when the row is added, not when
        ' it is created.
        Assert.Throws(Of NoNullAllowedException)(Sub() table.AddOrdenPagoChequesRow(noOrden))
        Dim noCheque As OrdenPagoChequesDataSet.OrdenPagoChequesRow = table.NewOrdenPagoChequesRow()
        noCheque.Id = Guid.NewGuid()
        noCheque.OrdenPagoId = Guid.NewGuid()
        Assert.Throws(Of NoNullAllowedException)(Sub() table.AddOrdenPagoChequesRow(noCheque))
        ' Reusing full.Id must fail, which shows that Id is unique.
        Assert.Throws(Of ConstraintException)(
            Sub() table.AddOrdenPagoChequesRow(full.Id, Guid.NewGuid(), Guid.NewGuid(), 1, Alta, Guid.NewGuid(), Alta, Guid.NewGuid(), 1))
        ' Rejected rows must not be left behind in the table.
        Assert.Equal(2, table.Count)
    End Sub

    <Fact>
    Public Sub FindsAndRemovesById()
        Dim ds As New OrdenPagoChequesDataSet()
        Dim row As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(ds)
        Dim id As Guid = row.Id
        Assert.Same(row, ds.OrdenPagoCheques.FindById(id))
        ' An unknown Id gives Nothing rather than an exception.
        Assert.Null(ds.OrdenPagoCheques.FindById(Guid.NewGuid()))
        ds.OrdenPagoCheques.RemoveOrdenPagoChequesRow(row)
        Assert.Equal(0, ds.OrdenPagoCheques.Count)
        Assert.Null(ds.OrdenPagoCheques.FindById(id))
    End Sub

    <Fact>
    Public Sub OptionalColumnsAnswerNullAndRefuseReadingWhenUnset()
        Dim ds As New OrdenPagoChequesDataSet()
        Dim row As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(ds)
        ' Each tuple binds one optional column's typed members to this row, so a single loop
        ' checks all six optional columns alike.
        Dim columns As New List(Of (Name As String, IsNull As Func(Of Boolean), SetNull As Action, Read As Func(Of Object))) From {
            ("SucursalAltaId", AddressOf row.IsSucursalAltaIdNull, AddressOf row.SetSucursalAltaIdNull, Function() row.SucursalAltaId),
            ("FechaAlta", AddressOf row.IsFechaAltaNull, AddressOf row.SetFechaAltaNull, Function() row.FechaAlta),
            ("OperadorAltaId", AddressOf row.IsOperadorAltaIdNull, AddressOf row.SetOperadorAltaIdNull, Function() row.OperadorAltaId),
            ("FechaModificacion", AddressOf row.IsFechaModificacionNull, AddressOf row.SetFechaModificacionNull, Function() row.FechaModificacion),
            ("OperadorModificacionId", AddressOf row.IsOperadorModificacionIdNull, AddressOf row.SetOperadorModificacionIdNull, Function() row.OperadorModificacionId),
            ("SucursalModificacionId", AddressOf row.IsSucursalModificacionIdNull, AddressOf row.SetSucursalModificacionIdNull, Function() row.SucursalModificacionId)}
        For Each column In columns
            Assert.False(column.IsNull())
            ' The typed getter must return the same value as the untyped indexer by column name.
            Assert.Equal(row(column.Name), column.Read())
            column.SetNull()
            Assert.True(column.IsNull())
            ' After the column is set to null, the typed getter throws StrongTypingException
            ' instead of returning a default value, and the message names the column in single
            ' quotes.
            Dim e As StrongTypingException = Assert.Throws(Of StrongTypingException)(Function() column.Read())
            Assert.Contains("'" & column.Name & "'", e.Message)
        Next
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim ds As New OrdenPagoChequesDataSet()
        Dim seen As New List(Of String)
        Dim table As OrdenPagoChequesDataSet.OrdenPagoChequesDataTable = ds.OrdenPagoCheques
        Dim rowSeen As OrdenPagoChequesDataSet.OrdenPagoChequesRow = Nothing
        ' Logs the event name and action, and keeps the last row reported, so the test can check
        ' both the order of events and which row they refer to.
        Dim record = Sub(name As String, e As OrdenPagoChequesDataSet.OrdenPagoChequesRowChangeEvent)
                         seen.Add(name & " " & e.Action.ToString())
                         rowSeen = e.Row
                     End Sub
        AddHandler table.OrdenPagoChequesRowChanging, Sub(s, e) record("Changing", e)
        AddHandler table.OrdenPagoChequesRowChanged, Sub(s, e) record("Changed", e)
        AddHandler table.OrdenPagoChequesRowDeleting, Sub(s, e) record("Deleting", e)
        AddHandler table.OrdenPagoChequesRowDeleted, Sub(s, e) record("Deleted", e)

        ' Adding a row must raise Changing and then Changed with action Add, carrying the same row
        ' object.
        Dim row As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(ds)
        Assert.Same(row, rowSeen)
        row.SucursalAltaId = 9
        row.Delete()
        Assert.Same(row, rowSeen)
        ' The exact list also proves that no other typed events fired.
        Assert.Equal({"Changing Add", "Changed Add", "Changing Change", "Changed Change", "Deleting Delete", "Deleted Delete"}, seen)
    End Sub

    <Fact>
    Public Sub WriteXmlAndReadXmlRoundTrip()
        Dim ds As New OrdenPagoChequesDataSet()
        FullRow(ds)
        Dim plain As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(ds)
        ' The second row carries a null FechaAlta, so the round trip must keep the null as well as
        ' the values.
        plain.SetFechaAltaNull()
        Dim xml As New IO.StringWriter()
        ds.WriteXml(xml)
        Dim back As New OrdenPagoChequesDataSet()
        back.ReadXml(New IO.StringReader(xml.ToString()))
        AssertSameRows(ds, back)
        ' The null must come back as null, not as a default date.
        Assert.True(back.OrdenPagoCheques.FindById(plain.Id).IsFechaAltaNull())
    End Sub

    ''' <summary>
    ''' The mode is set before data is added. After the trip, the typed property and
    ''' Tables("OrdenPagoCheques") must be the same table, showing that the restored dataset's typed
    ''' property points at the loaded table.
    ''' </summary>
    Private Shared Function RoundTripInMode(mode As SchemaSerializationMode,
                                            trip As Func(Of OrdenPagoChequesDataSet, OrdenPagoChequesDataSet)) As OrdenPagoChequesDataSet
        Dim ds As New OrdenPagoChequesDataSet()
        ds.SchemaSerializationMode = mode
        FullRow(ds)
        Dim back As OrdenPagoChequesDataSet = trip(ds)
        AssertSameRows(ds, back)
        Assert.Same(back.Tables("OrdenPagoCheques"), back.OrdenPagoCheques)
        Return back
    End Function

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub XmlSerializerRoundTripInBothSchemaModes(mode As SchemaSerializationMode)
        ' One serializer instance is used for both serializing and deserializing.
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(OrdenPagoChequesDataSet))
        RoundTripInMode(mode, Function(ds)
                                  Dim xml As New IO.StringWriter()
                                  serializer.Serialize(xml, ds)
                                  Return CType(serializer.Deserialize(New IO.StringReader(xml.ToString())), OrdenPagoChequesDataSet)
                              End Function)
    End Sub

    <Fact>
    Public Sub ExportsTheSchemaOnce()
        Dim xs As New Xml.Schema.XmlSchemaSet()
        ' The first call adds exactly one schema under the dataset namespace and returns a complex
        ' type with a particle.
        Dim type As Xml.Schema.XmlSchemaComplexType = OrdenPagoChequesDataSet.GetTypedDataSetSchema(xs)
        Assert.NotNull(type.Particle)
        Assert.Equal(1, xs.Count)
        Assert.True(xs.Contains("http://tempuri.org/OrdenPagoChequesDataSet.xsd"))
        ' Calling the dataset export again, and then the table export, must reuse the existing
        ' schema, so the count stays 1.
        OrdenPagoChequesDataSet.GetTypedDataSetSchema(xs)
        Dim tableType As Xml.Schema.XmlSchemaComplexType = OrdenPagoChequesDataSet.OrdenPagoChequesDataTable.GetTypedTableSchema(xs)
        Assert.Equal(2, tableType.Attributes.Count)
        Assert.Equal(1, xs.Count)

        ' The table export on an empty set must also add exactly one schema.
        Dim tableFirst As New Xml.Schema.XmlSchemaSet()
        OrdenPagoChequesDataSet.OrdenPagoChequesDataTable.GetTypedTableSchema(tableFirst)
        Assert.Equal(1, tableFirst.Count)
    End Sub

    Private Shared Function BinaryRoundTrip(Of T)(value As T) As T
#Disable Warning SYSLIB0011
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Using stream As New IO.MemoryStream()
            formatter.Serialize(stream, value)
            ' Rewinding is needed because Serialize leaves the position at the end, where
            ' Deserialize would find nothing to read.
            stream.Position = 0
            Return CType(formatter.Deserialize(stream), T)
        End Using
#Enable Warning SYSLIB0011
    End Function

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub BinaryFormatterRoundTripInBothSchemaModes(mode As SchemaSerializationMode)
        ' T is inferred as the dataset type.
        Dim back As OrdenPagoChequesDataSet = RoundTripInMode(mode, AddressOf BinaryRoundTrip)
        ' A row added after deserialization must be findable by Id, so the restored table's key
        ' lookup still works.
        Dim added As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(back)
        Assert.Same(added, back.OrdenPagoCheques.FindById(added.Id))
    End Sub

    <Fact>
    Public Sub BinaryFormatterRoundTripOfTheTable()
        Dim ds As New OrdenPagoChequesDataSet()
        Dim row As OrdenPagoChequesDataSet.OrdenPagoChequesRow = FullRow(ds)
        ' The table alone is serialized, and it must come back typed, with its rows and typed
        ' columns.
        Dim back As OrdenPagoChequesDataSet.OrdenPagoChequesDataTable = BinaryRoundTrip(ds.OrdenPagoCheques)
        Assert.Equal(row.ItemArray, back.FindById(row.Id).ItemArray)
        AssertTypedColumns(back)
    End Sub

    <Fact>
    Public Sub CopiesAreTypedAndRemovingTheTableClearsTheProperty()
        Dim ds As New OrdenPagoChequesDataSet()
        ds.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        FullRow(ds)
        ' Clone copies the schema and the serialization mode but no rows.
        Dim clone As OrdenPagoChequesDataSet = CType(ds.Clone(), OrdenPagoChequesDataSet)
        Assert.Equal(0, clone.OrdenPagoCheques.Count)
        Assert.Equal(SchemaSerializationMode.ExcludeSchema, clone.SchemaSerializationMode)
        Dim copy As OrdenPagoChequesDataSet = CType(ds.Copy(), OrdenPagoChequesDataSet)
        AssertSameRows(ds, copy)
        ' No AcceptChanges has been called, so every row is still Added and GetChanges returns all
        ' of them.
        Dim changes As OrdenPagoChequesDataSet = CType(ds.GetChanges(), OrdenPagoChequesDataSet)
        AssertSameRows(ds, changes)
        Dim tableClone As OrdenPagoChequesDataSet.OrdenPagoChequesDataTable = CType(ds.OrdenPagoCheques.Clone(), OrdenPagoChequesDataSet.OrdenPagoChequesDataTable)
        AssertTypedColumns(tableClone)

        ' Once the table is removed from the collection, the typed property must give Nothing.
        copy.Tables.Remove(copy.OrdenPagoCheques)
        Assert.Null(copy.OrdenPagoCheques)
    End Sub
End Class
