''' <summary>
''' Exercises the typed booking dataset with xUnit facts built on one fixture. TwoBookings builds a
''' fresh dataset holding B1 with every value and B2 with an empty Pay_date, and AssertTwoBookings
''' checks a table against that content. Each fact builds its own dataset, so no state is shared
''' between facts. The round-trip helpers write a graph to memory and read it back, so serialized
''' results are checked with the same assertions as the in-memory fixture.
''' </summary>
Public Class DataSet4Tests

    ' Two bookings with their payments, the second with its Pay_date left empty.
    Private Shared Function TwoBookings() As DataSet4
        Dim ds As New DataSet4()
        ds.DataTable1.AddDataTable1Row("B1", 2.5, 3, "P1", "2026-12-01", 300)
        ' The second row goes through NewDataTable1Row, the property setters and SetPay_dateNull,
        ' so both ways of adding a row are exercised.
        Dim row = ds.DataTable1.NewDataTable1Row()
        row.Book_ID = "B2"
        row.Book_Dservice = 1.25
        row.Total1 = 1
        row.Pay_ID = "P2"
        row.SetPay_dateNull()
        row.Pay_price = 150
        ds.DataTable1.AddDataTable1Row(row)
        Return ds
    End Function

    ''' <summary>
    ''' B1 is checked field by field, while B2 is checked only by ID, empty date and price.
    ''' </summary>
    Private Shared Sub AssertTwoBookings(ByVal t As DataSet4.DataTable1DataTable)
        Assert.Equal(2, t.Count)
        Assert.Equal("B1", t(0).Book_ID)
        Assert.Equal(2.5, t(0).Book_Dservice)
        Assert.Equal(3, t(0).Total1)
        Assert.Equal("P1", t(0).Pay_ID)
        Assert.Equal("2026-12-01", t(0).Pay_date)
        Assert.Equal(300, t(0).Pay_price)
        Assert.Equal("B2", t(1).Book_ID)
        Assert.True(t(1).IsPay_dateNull())
        Assert.Equal(150, t(1).Pay_price)
    End Sub

    Private Shared Function BinaryRoundTrip(ByVal graph As Object) As Object
        Dim formatter As New BinaryFormatter()
        Using stream As New MemoryStream()
            formatter.Serialize(stream, graph)
            ' The stream is rewound after writing; otherwise Deserialize would start reading at
            ' the end.
            stream.Position = 0
            Return formatter.Deserialize(stream)
        End Using
    End Function

    Private Shared Function XmlRoundTrip(ByVal ds As DataSet4) As DataSet4
        Dim serializer As New XmlSerializer(GetType(DataSet4))
        Dim writer As New StringWriter()
        serializer.Serialize(writer, ds)
        ' The dataset is serialized to text and read back from a new reader over that text.
        Return DirectCast(serializer.Deserialize(New StringReader(writer.ToString())), DataSet4)
    End Function

    <Fact>
    Public Sub RecordsBookingsWithTheirPayments()
        AssertTwoBookings(TwoBookings().DataTable1)
    End Sub

    <Fact>
    Public Sub RefusesABookingWithoutBookOrPayId()
        Dim t = New DataSet4().DataTable1
        Assert.Throws(Of NoNullAllowedException)(Function() t.AddDataTable1Row(Nothing, 1, 1, "P1", "2026-12-01", 10))
        Dim row = t.NewDataTable1Row()
        row.Book_ID = "B1"
        ' Only Book_ID is set, so the empty Pay_ID still makes the add fail.
        Assert.Throws(Of NoNullAllowedException)(Sub() t.AddDataTable1Row(row))
        ' A count of zero shows that neither failed add left a row behind.
        Assert.Equal(0, t.Count)
    End Sub

    <Fact>
    Public Sub LeavesOptionalValuesEmpty()
        Dim row = New DataSet4().DataTable1.AddDataTable1Row("B1", 2.5, 3, "P1", "2026-12-01", 300)
        row.SetBook_DserviceNull()
        row.SetTotal1Null()
        row.SetPay_dateNull()
        row.SetPay_priceNull()
        Assert.True(row.IsBook_DserviceNull() And row.IsTotal1Null() And row.IsPay_dateNull() And row.IsPay_priceNull())
        ' Each getter on an empty cell throws, and the message names the column.
        Assert.Contains("'Book_Dservice'", Assert.Throws(Of StrongTypingException)(Function() row.Book_Dservice).Message)
        Assert.Contains("'Total1'", Assert.Throws(Of StrongTypingException)(Function() row.Total1).Message)
        Assert.Contains("'Pay_date'", Assert.Throws(Of StrongTypingException)(Function() row.Pay_date).Message)
        Assert.Contains("'Pay_price'", Assert.Throws(Of StrongTypingException)(Function() row.Pay_price).Message)
    End Sub

    <Fact>
    Public Sub RemovesABooking()
        Dim t = TwoBookings().DataTable1
        t.RemoveDataTable1Row(t(0))
        Assert.Equal(1, t.Count)
        ' After the first row is removed, B2 shifts to index 0.
        Assert.Equal("B2", t(0).Book_ID)
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim t = TwoBookings().DataTable1
        Dim row = t(0)
        Dim seen As New List(Of String)
        Dim record = Sub(name As String, e As DataSet4.DataTable1RowChangeEvent)
                         ' Each typed event must carry the very row instance that was changed.
                         Assert.Same(row, e.Row)
                         seen.Add(name & " " & e.Action.ToString())
                     End Sub
        AddHandler t.DataTable1RowChanging, Sub(s, e) record("Changing", e)
        AddHandler t.DataTable1RowChanged, Sub(s, e) record("Changed", e)
        AddHandler t.DataTable1RowDeleting, Sub(s, e) record("Deleting", e)
        AddHandler t.DataTable1RowDeleted, Sub(s, e) record("Deleted", e)
        row.Pay_price = 320
        row.Delete()
        ' The setter raises Changing then Changed, and Delete raises Deleting then Deleted, in
        ' that order.
        Assert.Equal({"Changing Change", "Changed Change", "Deleting Delete", "Deleted Delete"}, seen)
    End Sub

    <Fact>
    Public Sub CopiesSchemaAndRows()
        Dim ds = TwoBookings()
        ' The mode is set before cloning so the fact can check that the clone keeps it.
        ds.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        Dim clone = DirectCast(ds.Clone(), DataSet4)
        Assert.Equal(0, clone.DataTable1.Count)
        ' The typed property and the Tables collection must point to the same table in the clone.
        Assert.Same(clone.Tables("DataTable1"), clone.DataTable1)
        Assert.Equal(SchemaSerializationMode.ExcludeSchema, clone.SchemaSerializationMode)
        clone.DataTable1.AddDataTable1Row("B3", 1, 1, "P3", "2026-12-02", 90)
        Assert.Equal(90, clone.DataTable1(0).Pay_price)
        ' Unlike Clone, Copy brings the rows along.
        AssertTwoBookings(DirectCast(ds.Copy(), DataSet4).DataTable1)
        Dim table = DirectCast(ds.DataTable1.Clone(), DataSet4.DataTable1DataTable)
        table.AddDataTable1Row("B4", 1, 1, "P4", "2026-12-03", 80)
        Assert.Equal(80, table(0).Pay_price)
    End Sub

    <Fact>
    Public Sub SavesAndLoadsXmlWithSchema()
        Dim stream As New MemoryStream()
        TwoBookings().WriteXml(stream, XmlWriteMode.WriteSchema)
        stream.Position = 0
        Dim loaded As New DataSet4()
        loaded.ReadXml(stream)
        AssertTwoBookings(loaded.DataTable1)
        ' With the schema written, the column comes back as Double rather than as text.
        Assert.Equal(GetType(Double), loaded.DataTable1.Book_DserviceColumn.DataType)
    End Sub

    <Fact>
    Public Sub RoundTripsThroughXmlSerializer()
        AssertTwoBookings(XmlRoundTrip(TwoBookings()).DataTable1)
        Dim ds = TwoBookings()
        ds.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        ' The round trip must also hold when the schema is excluded.
        AssertTwoBookings(XmlRoundTrip(ds).DataTable1)
    End Sub

    <Fact>
    Public Sub ProvidesTheTypedSchemas()
        Dim xs As New XmlSchemaSet()
        ' The dataset schema is added to the given set under the dataset's target namespace.
        Assert.IsType(Of XmlSchemaSequence)(DataSet4.GetTypedDataSetSchema(xs).Particle)
        Assert.True(xs.Contains("http://tempuri.org/DataSet4.xsd"))
        Dim tableSet As New XmlSchemaSet()
        Dim tableType = DataSet4.DataTable1DataTable.GetTypedTableSchema(tableSet)
        ' The table type has an attribute whose fixed value names the typed table class.
        Assert.Contains(tableType.Attributes.Cast(Of XmlSchemaAttribute)(), Function(a) a.FixedValue = "DataTable1DataTable")
        Assert.True(tableSet.Contains("http://tempuri.org/DataSet4.xsd"))
    End Sub

    <Fact>
    Public Sub AddsTheSchemaToASetOnlyOnce()
        Dim xs As New XmlSchemaSet()
        DataSet4.GetTypedDataSetSchema(xs)
        DataSet4.GetTypedDataSetSchema(xs)
        DataSet4.DataTable1DataTable.GetTypedTableSchema(xs)
        ' Three requests against one set still leave only one schema in it.
        Assert.Equal(1, xs.Count)
    End Sub

    <Fact>
    Public Sub RoundTripsThroughBinaryFormatter()
        AssertTwoBookings(DirectCast(BinaryRoundTrip(TwoBookings()), DataSet4).DataTable1)
        ' A lone typed table also survives the binary round trip.
        AssertTwoBookings(DirectCast(BinaryRoundTrip(TwoBookings().DataTable1), DataSet4.DataTable1DataTable))
        Dim binary = TwoBookings()
        binary.RemotingFormat = SerializationFormat.Binary
        AssertTwoBookings(DirectCast(BinaryRoundTrip(binary), DataSet4).DataTable1)
        Dim excluded = TwoBookings()
        excluded.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        AssertTwoBookings(DirectCast(BinaryRoundTrip(excluded), DataSet4).DataTable1)
    End Sub

    <Fact>
    Public Sub DropsTheTypedTableWhenItIsRemoved()
        Dim ds = TwoBookings()
        ds.Tables.Remove("DataTable1")
        ' Once the table leaves the Tables collection, the typed property returns Nothing.
        Assert.Null(ds.DataTable1)
    End Sub

End Class
