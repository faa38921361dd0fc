''' <summary>
''' Tests the typed data set's LOGIN table: adding, finding and removing rows, key and length rules,
''' null columns, typed row events, and round trips through XML files, XmlSerializer,
''' BinaryFormatter, Clone and Copy. NewFilledDataSet and AssertFilledRows work as a pair. The first
''' builds a two-row table in which bob's password is null. The second checks exactly that content,
''' so each round-trip test compares against the same fixture.
''' </summary>
Public Class SAMPLEDataSetTests

    Private Shared Function NewFilledDataSet() As SAMPLEDataSet
        Dim ds As SAMPLEDataSet = New SAMPLEDataSet()
        ds.LOGIN.AddLOGINRow("alice", "pw1")
        ' SetpassWordNull is called on the returned row, so bob ends up with a null password
        ' rather than pw2, which AssertFilledRows expects.
        ds.LOGIN.AddLOGINRow("bob", "pw2").SetpassWordNull()
        Return ds
    End Function

    Private Shared Sub AssertFilledRows(ByVal table As SAMPLEDataSet.LOGINDataTable)
        Assert.Equal(2, table.Count)
        ' Rows are looked up by ID -1 and -2, the IDs that the first two adds receive in a fresh
        ' table (as KeepsLogins asserts). The fixture must therefore add its rows in this order.
        Assert.Equal("alice", table.FindByID(-1).userName)
        Assert.Equal("pw1", table.FindByID(-1).passWord)
        Assert.Equal("bob", table.FindByID(-2).userName)
        Assert.True(table.FindByID(-2).IspassWordNull())
    End Sub

    <Fact>
    Public Sub KeepsLogins()
        Dim ds As SAMPLEDataSet = New SAMPLEDataSet()
        Dim alice As SAMPLEDataSet.LOGINRow = ds.LOGIN.AddLOGINRow("alice", "pw1")
        Dim bob As SAMPLEDataSet.LOGINRow = ds.LOGIN.AddLOGINRow("bob", "pw2")
        Assert.Equal(-1, alice.ID)
        Assert.Equal(-2, bob.ID)
        Assert.Equal(2, ds.LOGIN.Count)
        Assert.Equal("bob", ds.LOGIN(1).userName)
        Assert.Same(bob, ds.LOGIN.FindByID(-2))
        ' An ID that no row holds returns Nothing rather than throwing.
        Assert.Null(ds.LOGIN.FindByID(-9))

        Dim carol As SAMPLEDataSet.LOGINRow = ds.LOGIN.NewLOGINRow()
        carol.userName = "carol"
        carol.passWord = "pw3"
        ds.LOGIN.AddLOGINRow(carol)
        Assert.Equal(3, ds.LOGIN.Count)
        ' carol, the third row added, is found under -3. After RemoveLOGINRow that ID no longer
        ' resolves.
        Assert.Same(carol, ds.LOGIN.FindByID(-3))
        ds.LOGIN.RemoveLOGINRow(carol)
        Assert.Equal(2, ds.LOGIN.Count)
        Assert.Null(ds.LOGIN.FindByID(-3))
    End Sub

    <Fact>
    Public Sub RefusesTakenIDAndOverlongUserName()
        Dim ds As SAMPLEDataSet = NewFilledDataSet()
        Dim twin As SAMPLEDataSet.LOGINRow = ds.LOGIN.NewLOGINRow()
        ' Forcing ID -1, which alice already holds, makes the add throw ConstraintException. A
        ' 256-character user name throws ArgumentException. The count check shows that neither
        ' failed add left a row behind.
        twin.ID = -1
        Assert.Throws(Of ConstraintException)(Sub() ds.LOGIN.AddLOGINRow(twin))
        Assert.Throws(Of ArgumentException)(Sub() ds.LOGIN.AddLOGINRow(New String("x"c, 256), "pw"))
        Assert.Equal(2, ds.LOGIN.Count)
    End Sub

    <Fact>
    Public Sub BlankFieldsRaiseStrongTypingExceptionNamingTheColumn()
        Dim row As SAMPLEDataSet.LOGINRow = New SAMPLEDataSet().LOGIN.AddLOGINRow("alice", "pw1")
        row.SetuserNameNull()
        row.SetpassWordNull()
        Assert.True(row.IsuserNameNull())
        Assert.True(row.IspassWordNull())
        ' Reading a null column through its typed property throws StrongTypingException, and the
        ' message quotes the column name. The Is...Null methods are the checks that do not throw.
        Assert.Contains("'userName'", Assert.Throws(Of StrongTypingException)(Function() row.userName).Message)
        Assert.Contains("'passWord'", Assert.Throws(Of StrongTypingException)(Function() row.passWord).Message)
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim table As SAMPLEDataSet.LOGINDataTable = New SAMPLEDataSet().LOGIN
        Dim heard As List(Of Tuple(Of String, SAMPLEDataSet.LOGINRowChangeEvent)) = New List(Of Tuple(Of String, SAMPLEDataSet.LOGINRowChangeEvent))()
        AddHandler table.LOGINRowChanging, Sub(sender, e) heard.Add(Tuple.Create("Changing", e))
        AddHandler table.LOGINRowChanged, Sub(sender, e) heard.Add(Tuple.Create("Changed", e))
        AddHandler table.LOGINRowDeleting, Sub(sender, e) heard.Add(Tuple.Create("Deleting", e))
        AddHandler table.LOGINRowDeleted, Sub(sender, e) heard.Add(Tuple.Create("Deleted", e))
        Dim row As SAMPLEDataSet.LOGINRow = table.AddLOGINRow("alice", "pw1")
        row.Delete()
        ' Adding raises Changing then Changed with action Add. Delete raises Deleting then Deleted
        ' with action Delete. All four events carry the same row object.
        Assert.Equal(New String() {"Changing Add", "Changed Add", "Deleting Delete", "Deleted Delete"}, heard.Select(Function(h) h.Item1 & " " & h.Item2.Action.ToString()))
        Assert.All(heard, Sub(h) Assert.Same(row, h.Item2.Row))
    End Sub

    <Fact>
    Public Sub SavesAndLoadsXmlFile()
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            NewFilledDataSet().WriteXml(path, XmlWriteMode.WriteSchema)
            Dim loaded As SAMPLEDataSet = New SAMPLEDataSet()
            ' Reading into a fresh set must rebuild the same two rows, including bob's null
            ' password.
            loaded.ReadXml(path)
            AssertFilledRows(loaded.LOGIN)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub TransfersThroughXmlSerializer()
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(SAMPLEDataSet))
        Dim stream As MemoryStream = New MemoryStream()
        serializer.Serialize(stream, NewFilledDataSet())
        stream.Position = 0
        Dim back As SAMPLEDataSet = CType(serializer.Deserialize(stream), SAMPLEDataSet)
        ' After deserialization, the typed LOGIN property must be the very table found by name,
        ' not a separate instance.
        Assert.Same(back.Tables("LOGIN"), back.LOGIN)
        AssertFilledRows(back.LOGIN)

        Dim xs As XmlSchemaSet = New XmlSchemaSet()
        ' Each schema method is called twice on one set, yet the set must still hold a single
        ' schema, so repeated calls add no duplicates.
        SAMPLEDataSet.GetTypedDataSetSchema(xs)
        SAMPLEDataSet.GetTypedDataSetSchema(xs)
        SAMPLEDataSet.LOGINDataTable.GetTypedTableSchema(xs)
        SAMPLEDataSet.LOGINDataTable.GetTypedTableSchema(xs)
        Assert.Equal(1, xs.Count)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub TransfersThroughBinaryFormatter(ByVal mode As SchemaSerializationMode)
        Dim ds As SAMPLEDataSet = NewFilledDataSet()
        ' The theory runs once with the schema included and once with it excluded. Both modes must
        ' restore the same rows.
        ds.SchemaSerializationMode = mode
        Dim formatter As BinaryFormatter = New BinaryFormatter()
        Dim stream As MemoryStream = New MemoryStream()
        formatter.Serialize(stream, ds)
        stream.Position = 0
        Dim back As SAMPLEDataSet = CType(formatter.Deserialize(stream), SAMPLEDataSet)
        Assert.Same(back.Tables("LOGIN"), back.LOGIN)
        AssertFilledRows(back.LOGIN)
    End Sub

    <Fact>
    Public Sub CopiesAndForgetsARemovedTable()
        Dim ds As SAMPLEDataSet = NewFilledDataSet()
        ds.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        Dim cln As SAMPLEDataSet = CType(ds.Clone(), SAMPLEDataSet)
        ' Clone keeps the structure and SchemaSerializationMode but no rows. Copy, on either the
        ' set or the table, keeps both rows.
        Assert.Equal(0, cln.LOGIN.Count)
        Assert.Same(cln.Tables("LOGIN"), cln.LOGIN)
        Assert.Equal(SchemaSerializationMode.ExcludeSchema, cln.SchemaSerializationMode)
        AssertFilledRows(CType(ds.Copy(), SAMPLEDataSet).LOGIN)
        AssertFilledRows(CType(ds.LOGIN.Copy(), SAMPLEDataSet.LOGINDataTable))

        ' Once the table is removed from Tables, the LOGIN property returns Nothing.
        ds.Tables.Remove(ds.LOGIN)
        Assert.Null(ds.LOGIN)
    End Sub
End Class
